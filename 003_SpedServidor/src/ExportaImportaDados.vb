''' <summary>
''' A form that lets the user pick a base table in a company's SQL Server database and list its rows
''' filtered by one column. On load it takes the company code and dates from gString and looks up
''' the company through the Azure connection to get its database settings. It then opens lConexaoSgp
''' over OLE DB and lists the tables. Leaving the table combo runs a TOP 1 query that fills the
''' column combo and the SELECT list, so a table must be chosen this way before OK. OK validates the
''' inputs, then AtualizaGrid builds the WHERE clause and MontaGrid runs the query into the grid.
''' </summary>
Public Class ExportaImportaDados

  Private lSQL As String
  ''' <summary>
  ''' Sample query on the chosen table, used only to read its column names and types.
  ''' </summary>
  Private lISQL As String
  ''' <summary>
  ''' SELECT list built by PreencheCampo, with every column name in brackets.
  ''' </summary>
  Private lCampos As String
  Private lCondicao As String

  Private lCodigoEmpresa As Int16

  Private lDataInicial As Date
  Private lDataFinal As Date

  Private conn As OleDb.OleDbConnection
  Private cmd As OleDb.OleDbCommand

  Private lEmpresa As New BrabeRio.cEmpresa

  Private lConexaoSgp As BrabeRio.cConexaoSgp

  Private Sub ExportaImportaDados_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
    Finaliza()
  End Sub

  Private Sub ExportaImportaDados_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' gString holds the company code, start date and end date as segments 1 to 3. It is cleared
    ' after reading so the values are used only once.
    If gString.Trim.Length > 0 Then
      lCodigoEmpresa = gFuncoesDiversas.RetiraString(1, gString)
      lDataInicial = gFuncoesDiversas.RetiraString(2, gString)
      lDataFinal = gFuncoesDiversas.RetiraString(3, gString)
      gString = ""
    End If

    ' The table list queries lConexaoSgp, so it is filled only when that connection opened. The
    ' operator list is filled either way.
    If AbreBdSgp() Then PreencheCboTabela()
    PreencheOperador()
  End Sub

  Private Function AbreBdSgp() As Boolean
    Dim xStringConexao As New Text.StringBuilder

    AbreBdSgp = False

    ' The Azure connection stays open only while the company is looked up. If it cannot open, the
    ' error is shown and logged, and End stops the whole application.
    If gConexaoAzure.AbreConexao() Then
      If DefineEmpresa(lCodigoEmpresa) = True Then
        lblConexao.Text += lEmpresa.IPBD + "," + lEmpresa.PortaBD
      End If

      gConexaoAzure.FechaConexao()
    Else
      MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
      gFuncoesDiversas.CriaLog(Me.GetType().Name & ".txtCodigo_LostFocus Erro ao conectar com o Azure.", "", "")
      End
    End If

    Try
      ' Only SQLSERVER is handled. Any other type shows a message and returns False without
      ' building a connection.
      If lEmpresa.TipoBD = "SQLSERVER" Then
        xStringConexao.Clear()
        ' PreencheCboTabela reads the catalog as the third ';'-separated segment of the connection
        ' string, so the order of these segments matters. For example, "PROVIDER=SQLOLEDB.1;DATA
        ' SOURCE=h,1433;INITIAL CATALOG=Db;..." gives "Db".
        xStringConexao.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
        xStringConexao.Append(lEmpresa.IPBD)
        xStringConexao.Append(",")
        xStringConexao.Append(lEmpresa.PortaBD)
        xStringConexao.Append(";INITIAL CATALOG=")
        xStringConexao.Append(lEmpresa.NomeBD)
        xStringConexao.Append(";USER ID=")
        xStringConexao.Append(lEmpresa.UsuarioBD)
        xStringConexao.Append(";PASSWORD=")
        xStringConexao.Append(lEmpresa.SenhaBD)
        xStringConexao.Append(";")
      Else
        MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & vbNewLine & "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & vbNewLine & "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Function
      End If

      lConexaoSgp = New BrabeRio.cConexaoSgp(xStringConexao.ToString)

      If lConexaoSgp.AbreConexao() = True Then
        AbreBdSgp = True
      End If

    Catch ex As Exception
      ' The password value is masked in the log, so "PASSWORD=abc;" becomes "PASSWORD=***;". The
      ' exception is swallowed and the function returns False.
      gFuncoesDiversas.CriaLog(Me.GetType().Name & ".AbreBdSgp Erro desconhecido.", Err.Description, "xStringConexao.ToString=" & System.Text.RegularExpressions.Regex.Replace(xStringConexao.ToString, "(password|pwd)\s*=[^;]*", "$1=***", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
    End Try

  End Function

  ''' <summary>
  ''' Loads the company into lEmpresa and copies its code, database code and name into the shared
  ''' gFuncoesDiversas fields. When the code is not found, those fields are left as they were.
  ''' </summary>
  Private Function DefineEmpresa(ByVal pCodigo As Int16) As Boolean
    DefineEmpresa = False

    If lEmpresa.LocalizarCodigo(pCodigo) Then
      gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
      gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
      gFuncoesDiversas.gEmpresaRazaoSocial = lEmpresa.RazaoSocial
      DefineEmpresa = True
    End If
  End Function

  Private Sub AtualizaGrid()

    Dim xComparador As String = ""
    Dim xDados As String
    Dim xCampo As String
    Dim xCampoEx As Integer
    Dim xds As New DataSet

    Try

      xCampo = cboCampo.Text

      ' A name typed with brackets, such as "[Nome]", is reduced to "Nome" so it can match a
      ' ColumnName.
      If Mid(xCampo, 1, 1) = "[" Then
        xCampo = Mid(xCampo, 2, Len(xCampo) - 2)
      End If

      xDados = txtCondicao.Text

      Dim xdt As DataTable

      ' The sample query is run again here to learn the selected column's data type.
      xdt = lConexaoSgp.MontaDS(lISQL).Tables(0)

      For xCampoEx = 0 To xdt.Columns.Count - 1
        If xdt.Columns(xCampoEx).ColumnName = xCampo Then
          ' The value is turned into a literal that fits the column type. Strings get their quotes
          ' doubled, so ab'c becomes '%ab''c%' for Semelhante and 'ab''c' otherwise. Dates become
          ' 'dd/MM/yyyy'. Any other type is parsed as an invariant decimal, so "12.50" works but
          ' "12,50" fails and reaches the Catch. If no column matches, the text is used as typed.
          If xdt.Columns(xCampoEx).DataType.ToString = "System.String" And cboOperador.Text = "Semelhante" Then
            xDados = "'%" & xDados.Replace("'", "''") & "%'"
          ElseIf xdt.Columns(xCampoEx).DataType.ToString = "System.String" And cboOperador.Text <> "Semelhante" Then
            xDados = "'" & xDados.Replace("'", "''") & "'"
          ElseIf xdt.Columns(xCampoEx).DataType.ToString = "System.DateTime" Then
            xDados = "'" & Format(CDate(xDados), "dd/MM/yyyy") & "'"
          Else
            xDados = Decimal.Parse(xDados, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
          End If
          Exit For
        End If
      Next
      xdt.Dispose()

      ' Maps each of the seven operator labels to its SQL operator. Any other text leaves the
      ' operator empty.
      If cboOperador.Text = "Diferente" Then
        xComparador = "<>"
      ElseIf cboOperador.Text = "Igual" Then
        xComparador = "="
      ElseIf cboOperador.Text = "Maior" Then
        xComparador = ">"
      ElseIf cboOperador.Text = "Maior Igual" Then
        xComparador = ">="
      ElseIf cboOperador.Text = "Menor" Then
        xComparador = "<"
      ElseIf cboOperador.Text = "Menor Igual" Then
        xComparador = "<="
      ElseIf cboOperador.Text = "Semelhante" Then
        xComparador = "Like"
      End If

      lCondicao = " WHERE [" & cboCampo.Text & "] " & xComparador & " " & xDados

      If txtEmpresa.Text <> "" Then
        ' Val turns non-numeric text into 0. The filter assumes the table has an Empresa column.
        lCondicao += " AND Empresa = " & Val(txtEmpresa.Text)
      End If

      If txtCondicao2.Text <> "" Then
        ' The extra condition is added as typed after a space, so it has to start with a
        ' connective such as AND.
        lCondicao += " " & txtCondicao2.Text
      End If

      lSQL = lCampos
      lSQL += " FROM " & cboTabela.Text
      lSQL += lCondicao

    Catch
      ' Finally still calls MontaGrid. If the failure happened before lSQL was rebuilt, the grid
      ' runs whatever query lSQL held before.
      MessageBox.Show(ErrorToString(), "Erro: AtualizaGrid.", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally
      MontaGrid()
    End Try

  End Sub

  Private Sub Finaliza()

  End Sub

  ''' <summary>
  ''' Binds the grid to the default view of the first result table. On error the message is shown
  ''' and the grid keeps its old source.
  ''' </summary>
  Private Sub MontaGrid()

    Try
      dtgDados.DataSource = lConexaoSgp.MontaDS(lSQL).Tables(0).DefaultView
    Catch
      MessageBox.Show(ErrorToString(), "Erro: MontaGrid.", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally

    End Try

  End Sub

  ''' <summary>
  ''' Rebuilds the column combo and lCampos from the sample query. For columns Id and Nome, lCampos
  ''' becomes "SELECT [Id], [Nome]". The first column overwrites the old value and the rest are
  ''' appended.
  ''' </summary>
  Private Sub PreencheCampo()
    Dim xCont As Integer

    Dim xdt As DataTable

    xdt = lConexaoSgp.MontaDS(lISQL).Tables(0)

    cboCampo.Items.Clear()

    For xCont = 0 To xdt.Columns.Count - 1
      cboCampo.Items.Add(xdt.Columns(xCont).ColumnName)
      If xCont = 0 Then
        lCampos = "SELECT [" & xdt.Columns(xCont).ColumnName & "]"
      Else
        lCampos += ", [" & xdt.Columns(xCont).ColumnName & "]"
      End If
    Next

    xdt.Dispose()

  End Sub

  ''' <summary>
  ''' Lists the base tables of the connected catalog in name order. The list is bound through
  ''' DataSource, and its "Nome" column is shown in the combo.
  ''' </summary>
  Private Sub PreencheCboTabela()
    Dim xconn() As String

    cboTabela.Items.Clear()
    lSQL = ""
    lSQL += "SELECT TABLE_NAME AS Nome"
    lSQL += "  FROM INFORMATION_SCHEMA.TABLES As Tabela"
    lSQL += " WHERE TABLE_TYPE = " & gFuncoesDiversas.PreparaTexto("BASE TABLE", gFuncoesDiversas.bdEnumSgp)

    xconn = lConexaoSgp.StringDeConexao.Split(";")
    xconn = xconn(2).Split("=")
    lSQL += "   AND TABLE_CATALOG = " & gFuncoesDiversas.PreparaTexto(xconn(1), gFuncoesDiversas.bdEnumSgp)

    lSQL += " ORDER BY TABLE_NAME"

    cboTabela.DataSource = lConexaoSgp.MontaDS(lSQL).Tables(0).DefaultView
    cboTabela.DisplayMember = "Nome"
  End Sub

  Private Sub PreencheOperador()
    cboOperador.Items.Clear()
    cboOperador.Items.Add("Diferente")
    cboOperador.Items.Add("Igual")
    cboOperador.Items.Add("Maior")
    cboOperador.Items.Add("Maior Igual")
    cboOperador.Items.Add("Menor")
    cboOperador.Items.Add("Menor Igual")
    cboOperador.Items.Add("Semelhante")
  End Sub

  Private Function PreparaDados(ByVal xDados As String, ByVal xTipo As String) As String
    Dim xValor As String = ""

    If xTipo = "System.Int16" Or xTipo = "System.Int32" Or xTipo = "System.Int64" Then
      xValor = xDados
    ElseIf xTipo = "System.String" Then
      xValor = "'" & gFuncoesDiversas.VerificaCaracterEspecial(xDados) & "'"
    ElseIf xTipo = "System.DateTime" Then
      If xDados = "Null" Then
        xValor = xDados
      Else
        xValor = "'" & Format(CDate(xDados), "dd/MM/yyyy") & "'"
      End If
    ElseIf xTipo = "System.Decimal" Then
      xValor = Format(CDec(xDados), "0000000000.0000;-000000000.0000")
      Mid(xValor, 11, 1) = "."
    ElseIf xTipo = "System.Boolean" Then
      If xDados = "False" Then
        xValor = gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp)
      ElseIf xDados = "True" Then
        xValor = gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumSgp)
      Else
        xValor = xDados
      End If
    End If

    Return xValor
  End Function

  ''' <summary>
  ''' Checks the table, field, operator and condition in that order. The first one missing gets a
  ''' message and the focus. The company and extra-condition boxes are optional.
  ''' </summary>
  Public Function ValidaCampos() As Boolean

    ValidaCampos = False

    If cboTabela.SelectedIndex = -1 Then
      MessageBox.Show("Selecione uma tabela.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
      cboTabela.Focus()
    ElseIf cboCampo.SelectedIndex = -1 Then
      MessageBox.Show("Selecione o campo a ser testado.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
      cboCampo.Focus()
    ElseIf cboOperador.SelectedIndex = -1 Then
      MessageBox.Show("Selecione um operador a ser testado.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
      cboOperador.Focus()
    ElseIf txtCondicao.Text = "" Then
      MessageBox.Show("Informe a condição a ser testada.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
      txtCondicao.Focus()
    Else
      ValidaCampos = True
    End If

  End Function

  Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
    If ValidaCampos() Then
      AtualizaGrid()
      dtgDados.Focus()
    End If
  End Sub

  Private Sub btnSair_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSair.Click
    Me.Close()
  End Sub

  ''' <summary>
  ''' Runs each time focus leaves the table combo, so lISQL, the column list and lCampos always
  ''' follow the current table.
  ''' </summary>
  Private Sub cboTabela_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTabela.Leave
    If cboTabela.SelectedIndex <> -1 Then
      lISQL = "SELECT TOP 1 * FROM " & cboTabela.Text
      PreencheCampo()
    End If
  End Sub

  Private Sub cboTabela_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cboTabela.KeyPress
    ' Enter moves the focus to the next control. Setting KeyAscii to 0 marks the key as handled,
    ' so the Enter character is not passed to the combo.
    Dim KeyAscii As Int16 = Asc(e.KeyChar)
    If KeyAscii = Keys.Enter Then
      KeyAscii = 0
      cboCampo.Focus()
    End If
    If KeyAscii = 0 Then
      e.Handled = True
    End If
  End Sub

  Private Sub cboCampo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cboCampo.KeyPress
    Dim KeyAscii As Int16 = Asc(e.KeyChar)
    If KeyAscii = Keys.Enter Then
      KeyAscii = 0
      cboOperador.Focus()
    End If
    If KeyAscii = 0 Then
      e.Handled = True
    End If
  End Sub

  Private Sub cboOperador_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cboOperador.KeyPress
    Dim KeyAscii As Int16 = Asc(e.KeyChar)
    If KeyAscii = Keys.Enter Then
      KeyAscii = 0
      txtCondicao.Focus()
    End If
    If KeyAscii = 0 Then
      e.Handled = True
    End If
  End Sub

  Private Sub txtCondicao_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtCondicao.KeyPress
    Dim KeyAscii As Int16 = Asc(e.KeyChar)
    If KeyAscii = Keys.Enter Then
      KeyAscii = 0
      btnOk.Focus()
    End If
    If KeyAscii = 0 Then
      e.Handled = True
    End If
  End Sub

  Private Sub txtEmpresa_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtEmpresa.KeyPress
    Dim KeyAscii As Int16 = Asc(e.KeyChar)
    If KeyAscii = Keys.Enter Then
      KeyAscii = 0
      btnOk.Focus()
    End If

    ' KeyAscii is passed to ValidaInteiro. If it comes back as 0, the check below discards the
    ' key.
    gFuncoesDiversas.ValidaInteiro(KeyAscii)

    If KeyAscii = 0 Then
      e.Handled = True
    End If
  End Sub
End Class
