-- SGP on PostgreSQL (database sgp), read directly by the POSTGRESQL branches of MenuServidor and ImportaNuvemParaCliente.
CREATE TABLE cliente (
  codigo int NOT NULL DEFAULT 0, razao_social varchar NOT NULL DEFAULT '', cgc varchar NOT NULL DEFAULT '',
  inscricao_estadual varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '', uf varchar NOT NULL DEFAULT '',
  cep varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '', fax varchar NOT NULL DEFAULT '',
  email varchar NOT NULL DEFAULT '', data_alteracao timestamp);
CREATE TABLE fornecedor (
  codigo int NOT NULL DEFAULT 0, razao_social varchar NOT NULL DEFAULT '', cgc varchar NOT NULL DEFAULT '',
  inscricao_estadual varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '', uf varchar NOT NULL DEFAULT '',
  cep varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '', fax varchar NOT NULL DEFAULT '',
  email varchar NOT NULL DEFAULT '', data_alteracao timestamp);
CREATE TABLE produto (
  subcodigo int NOT NULL DEFAULT 0, descricao varchar NOT NULL DEFAULT '', codigo_barras varchar NOT NULL DEFAULT '',
  unidade varchar NOT NULL DEFAULT '', codificacao_fiscal varchar NOT NULL DEFAULT '',
  aliquota_estadual smallint NOT NULL DEFAULT 0, codigo_grupo smallint NOT NULL DEFAULT 0, data_alteracao timestamp);
CREATE TABLE movimento_cabecalho_nota_fiscal_saida (
  empresa smallint NOT NULL DEFAULT 0, data_de_emissao date, serie_nf varchar NOT NULL DEFAULT '',
  numero_nf int NOT NULL DEFAULT 0, codigo_do_cliente int NOT NULL DEFAULT 0, saida_dev varchar NOT NULL DEFAULT '',
  valor_total numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE movimento_nota_fiscal_saida (
  empresa smallint NOT NULL DEFAULT 0, data_de_emissao date, serie_da_nota varchar NOT NULL DEFAULT '',
  numero_da_nota int NOT NULL DEFAULT 0, sequencia smallint NOT NULL DEFAULT 0, codigo_do_produto int NOT NULL DEFAULT 0,
  codificacao_fiscal varchar NOT NULL DEFAULT '', codigo_situacao_tributaria varchar NOT NULL DEFAULT '',
  quantidade numeric(18,4) NOT NULL DEFAULT 0, valor_unitario numeric(18,4) NOT NULL DEFAULT 0,
  valor_total numeric(18,4) NOT NULL DEFAULT 0, desconto_produto numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE grupo (
  codigo smallint NOT NULL DEFAULT 0, descricao varchar NOT NULL DEFAULT '');
