-- Central database ("Azure", catalog banco_principal): tables of the BrabeRio classes and of the programs' SQL.
CREATE TABLE cidadeibge (
  codigo varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '', uf varchar NOT NULL DEFAULT '',
  PRIMARY KEY (codigo));
CREATE TABLE cliente (
  empresa smallint NOT NULL DEFAULT 0, codigo int NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '',
  cnpj varchar NOT NULL DEFAULT '', cpf varchar NOT NULL DEFAULT '', "inscricao estadual" varchar NOT NULL DEFAULT '',
  "inscricao suframa" varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  numero varchar NOT NULL DEFAULT '', complemento varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '',
  cidade varchar NOT NULL DEFAULT '', estado varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '',
  "codigo do pais" varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '', fax varchar NOT NULL DEFAULT '',
  email varchar NOT NULL DEFAULT '', "data da alteracao" timestamp, PRIMARY KEY (empresa, codigo));
CREATE TABLE configuracaodiversa (
  empresa smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '', "campo utilizado" varchar NOT NULL DEFAULT '',
  data date, hora timestamp, codigo int NOT NULL DEFAULT 0, valor numeric(18,4) NOT NULL DEFAULT 0,
  verdadeiro boolean NOT NULL DEFAULT false, texto varchar NOT NULL DEFAULT '', PRIMARY KEY (empresa, nome));
CREATE TABLE contabilista (
  codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '', cpf varchar NOT NULL DEFAULT '',
  crc varchar NOT NULL DEFAULT '', cnpj varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  numero varchar NOT NULL DEFAULT '', complemento varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '',
  cidade varchar NOT NULL DEFAULT '', estado varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '',
  telefone varchar NOT NULL DEFAULT '', fax varchar NOT NULL DEFAULT '', email varchar NOT NULL DEFAULT '',
  PRIMARY KEY (codigo));
CREATE TABLE emailpadrao (
  competencia varchar NOT NULL DEFAULT '', "tipo de sped" smallint NOT NULL DEFAULT 0,
  "codigo do tipo de email" smallint NOT NULL DEFAULT 0, "email do remetente" varchar NOT NULL DEFAULT '',
  assunto varchar NOT NULL DEFAULT '', "texto do email" varchar NOT NULL DEFAULT '',
  PRIMARY KEY (competencia, "tipo de sped", "codigo do tipo de email"));
CREATE TABLE empresa (
  codigo smallint NOT NULL DEFAULT 0, "razao social" varchar NOT NULL DEFAULT '',
  "nome fantasia" varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '', numero varchar NOT NULL DEFAULT '',
  complemento varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '',
  estado varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '', cnpj varchar NOT NULL DEFAULT '',
  "inscricao estadual" varchar NOT NULL DEFAULT '', "inscricao municipal" varchar NOT NULL DEFAULT '',
  "inscricao suframa" varchar NOT NULL DEFAULT '', distribuidora varchar NOT NULL DEFAULT '',
  inativo boolean NOT NULL DEFAULT false, "responsavel legal" varchar NOT NULL DEFAULT '',
  "codigo do grupo" smallint NOT NULL DEFAULT 0, "tipo de empresa posto" boolean NOT NULL DEFAULT false,
  "tipo de empresa conveniencia" boolean NOT NULL DEFAULT false, telefone varchar NOT NULL DEFAULT '',
  fax varchar NOT NULL DEFAULT '', email varchar NOT NULL DEFAULT '', "email nfe" varchar NOT NULL DEFAULT '',
  "ip bd" varchar NOT NULL DEFAULT '', "tipo bd" varchar NOT NULL DEFAULT '', "nome bd" varchar NOT NULL DEFAULT '',
  "porta bd" varchar NOT NULL DEFAULT '', "usuario bd" varchar NOT NULL DEFAULT '',
  "senha bd" varchar NOT NULL DEFAULT '', "codigo do contabilista" smallint NOT NULL DEFAULT 0,
  "codigo bd" smallint NOT NULL DEFAULT 0, "cadastro centralizado" boolean NOT NULL DEFAULT false,
  matriz boolean NOT NULL DEFAULT false, filiais varchar NOT NULL DEFAULT '',
  "tipo de regime tributario" varchar NOT NULL DEFAULT '', "ip bd nuvem" varchar NOT NULL DEFAULT '',
  "entrada combustivel sped contribuicao" boolean NOT NULL DEFAULT false, "senha bd nuvem" varchar NOT NULL DEFAULT '',
  PRIMARY KEY (codigo));
CREATE TABLE entradacombustivel (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do tanque" smallint NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', quantidade numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, data, "codigo do tanque"));
CREATE TABLE equipamentoecf (
  empresa smallint NOT NULL DEFAULT 0, "codigo do modelo" varchar NOT NULL DEFAULT '',
  "modelo do equipamento" varchar NOT NULL DEFAULT '', "numero de serie" varchar NOT NULL DEFAULT '',
  "numero do caixa" smallint NOT NULL DEFAULT 0, "data da inativacao" date, PRIMARY KEY (empresa, "numero do caixa"));
CREATE TABLE fornecedor (
  empresa smallint NOT NULL DEFAULT 0, codigo int NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '',
  cnpj varchar NOT NULL DEFAULT '', cpf varchar NOT NULL DEFAULT '', "inscricao estadual" varchar NOT NULL DEFAULT '',
  "inscricao suframa" varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  numero varchar NOT NULL DEFAULT '', complemento varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '',
  cidade varchar NOT NULL DEFAULT '', estado varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '',
  "codigo do pais" varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '', fax varchar NOT NULL DEFAULT '',
  email varchar NOT NULL DEFAULT '', "data da alteracao" timestamp, PRIMARY KEY (empresa, codigo));
CREATE TABLE intervencaobico (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do bico" smallint NOT NULL DEFAULT 0,
  numero smallint NOT NULL DEFAULT 0, "tipo de combustivel" varchar NOT NULL DEFAULT '',
  motivo varchar NOT NULL DEFAULT '', "nome do interventor" varchar NOT NULL DEFAULT '',
  "cnpj do interventor" varchar NOT NULL DEFAULT '', "cpf do interventor" varchar NOT NULL DEFAULT '',
  "valor leitura antiga" numeric(18,4) NOT NULL DEFAULT 0, "valor leitura nova" numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, data, "codigo do bico", numero));
CREATE TABLE medicaocombustivel (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do tanque" smallint NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', quantidade numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, data, "codigo do tanque"));
CREATE TABLE modelodocumentofiscal (
  codigo varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '', PRIMARY KEY (codigo));
CREATE TABLE movimentoapuracaoicms (
  empresa smallint NOT NULL DEFAULT 0, data date, "valor total ajustes a debito" numeric(18,4) NOT NULL DEFAULT 0,
  "valor do saldo credor do icms" numeric(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (empresa, data));
CREATE TABLE movimentobico (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do bico" smallint NOT NULL DEFAULT 0,
  "numero da intervencao" smallint NOT NULL DEFAULT 0, "tipo de combustivel" char(2) NOT NULL DEFAULT '',
  "codigo do produto" smallint NOT NULL DEFAULT 0, "codigo do tanque" smallint NOT NULL DEFAULT 0,
  "leitura inicial" numeric(18,4) NOT NULL DEFAULT 0, "leitura final" numeric(18,4) NOT NULL DEFAULT 0,
  afericao numeric(18,4) NOT NULL DEFAULT 0, venda numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, data, "codigo do bico", "numero da intervencao"));
CREATE TABLE movimentocartao (
  empresa smallint NOT NULL DEFAULT 0, "data de emissao" date, "numero da ilha" smallint NOT NULL DEFAULT 0,
  periodo varchar NOT NULL DEFAULT '', "numero do lancamento" smallint NOT NULL DEFAULT 0, "data do vencimento" date,
  valor numeric(18,4) NOT NULL DEFAULT 0, "tipo do movimento" varchar NOT NULL DEFAULT '',
  "codigo da adm" int NOT NULL DEFAULT 0, "taxa administrativa" numeric(18,4) NOT NULL DEFAULT 0,
  "numero parcial do cartao" smallint NOT NULL DEFAULT 0, observacao varchar NOT NULL DEFAULT '',
  "numero do movimento do caixa" int NOT NULL DEFAULT 0, autorizacao varchar NOT NULL DEFAULT '',
  nsu varchar NOT NULL DEFAULT '', "data da baixa" date, "valor administrativo" numeric(18,4) NOT NULL DEFAULT 0,
  "numero do movimento do caixa baixa" int NOT NULL DEFAULT 0, credito boolean NOT NULL DEFAULT false);
CREATE TABLE movimentocupomfiscalcabecalho (
  empresa smallint NOT NULL DEFAULT 0, "codigo da ecf" smallint NOT NULL DEFAULT 0,
  "numero do cupom" int NOT NULL DEFAULT 0, data date, "data do cupom" date, hora time,
  periodo varchar NOT NULL DEFAULT '', "tipo do movimento" varchar NOT NULL DEFAULT '',
  "codigo do cliente" int NOT NULL DEFAULT 0, "codigo do conveniado" int NOT NULL DEFAULT 0,
  "forma de pagamento" smallint NOT NULL DEFAULT 0, "valor recebido" numeric(18,4) NOT NULL DEFAULT 0,
  "numero do cheque" varchar NOT NULL DEFAULT '', "cupom cancelado" boolean NOT NULL DEFAULT false,
  "codigo do usuario" smallint NOT NULL DEFAULT 0, "valor do desconto" numeric(18,4) NOT NULL DEFAULT 0,
  nome varchar NOT NULL DEFAULT '', "cpf cnpj" varchar NOT NULL DEFAULT '',
  PRIMARY KEY (empresa, "codigo da ecf", "numero do cupom", data));
CREATE TABLE movimentocupomfiscalitem (
  empresa smallint NOT NULL DEFAULT 0, "codigo da ecf" smallint NOT NULL DEFAULT 0,
  "numero do cupom" int NOT NULL DEFAULT 0, data date, ordem smallint NOT NULL DEFAULT 0,
  "codigo do produto" int NOT NULL DEFAULT 0, "valor unitario" numeric(18,4) NOT NULL DEFAULT 0,
  quantidade numeric(18,4) NOT NULL DEFAULT 0, "valor total" numeric(18,4) NOT NULL DEFAULT 0,
  "item cancelado" boolean NOT NULL DEFAULT false, "valor do desconto" numeric(18,4) NOT NULL DEFAULT 0,
  "valor do acrescimo" numeric(18,4) NOT NULL DEFAULT 0, "desconto embutido" boolean NOT NULL DEFAULT false,
  periodo smallint NOT NULL DEFAULT 0, "tipo de combustivel" varchar NOT NULL DEFAULT '',
  "codigo da aliquota" smallint NOT NULL DEFAULT 0, "codigo do grupo" smallint NOT NULL DEFAULT 0,
  "unidade de medida" varchar NOT NULL DEFAULT '', "cst icms" smallint NOT NULL DEFAULT 0,
  "aliquota icms" numeric(18,4) NOT NULL DEFAULT 0, "valor pis" numeric(18,4) NOT NULL DEFAULT 0,
  "valor cofins" numeric(18,4) NOT NULL DEFAULT 0, cfop varchar NOT NULL DEFAULT '',
  "cst pis" varchar NOT NULL DEFAULT '', "cst cofins" varchar NOT NULL DEFAULT '',
  "aliquota pis" numeric(18,4) NOT NULL DEFAULT 0, "aliquota cofins" numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, "codigo da ecf", "numero do cupom", data, ordem));
CREATE TABLE movimentonfecupom (
  empresa smallint NOT NULL DEFAULT 0, "data da emissao" date, "codigo do modelo" varchar NOT NULL DEFAULT '',
  serie varchar NOT NULL DEFAULT '', numero varchar NOT NULL DEFAULT '', entrada boolean NOT NULL DEFAULT false,
  saida boolean NOT NULL DEFAULT false, "codigo da ecf" smallint NOT NULL DEFAULT 0,
  "numero do cupom" int NOT NULL DEFAULT 0, "data do cupom" date, "cupom nominal" boolean NOT NULL DEFAULT false,
  "valor total" numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, "data da emissao", "codigo do modelo", serie, numero, "codigo da ecf", "numero do cupom"));
CREATE TABLE movimentonotafiscalaguaenergia (
  empresa smallint NOT NULL DEFAULT 0, "data da emissao" date, "codigo do modelo" varchar NOT NULL DEFAULT '',
  serie varchar NOT NULL DEFAULT '', numero varchar NOT NULL DEFAULT '', "codigo do participante" int NOT NULL DEFAULT 0,
  "tipo de produto" varchar NOT NULL DEFAULT '', "codigo de consumo" varchar NOT NULL DEFAULT '',
  "tipo de ligacao da energia" varchar NOT NULL DEFAULT '', "codigo grupo tensao da energia" varchar NOT NULL DEFAULT '',
  PRIMARY KEY (empresa, "data da emissao", "codigo do modelo", serie, numero, "codigo do participante"));
CREATE TABLE movimentonotafiscalcabecalho (
  empresa smallint NOT NULL DEFAULT 0, entrada boolean NOT NULL DEFAULT false, saida boolean NOT NULL DEFAULT false,
  "emissao propria" boolean NOT NULL DEFAULT false, "codigo do participante" int NOT NULL DEFAULT 0,
  "codigo do modelo" varchar NOT NULL DEFAULT '', "codigo da situacao" smallint NOT NULL DEFAULT 0,
  serie varchar NOT NULL DEFAULT '', numero varchar NOT NULL DEFAULT '', "chave da nfe" varchar NOT NULL DEFAULT '',
  "data da emissao" date, "data da entrada ou saida" date, "valor total" numeric(18,4) NOT NULL DEFAULT 0,
  "forma de pagamento" varchar NOT NULL DEFAULT '', "valor desconto" numeric(18,4) NOT NULL DEFAULT 0,
  "valor abatimento nao tributado" numeric(18,4) NOT NULL DEFAULT 0, "valor produtos" numeric(18,4) NOT NULL DEFAULT 0,
  "tipo de frete" varchar NOT NULL DEFAULT '', "valor frete" numeric(18,4) NOT NULL DEFAULT 0,
  "valor seguro" numeric(18,4) NOT NULL DEFAULT 0, "valor outras despesas" numeric(18,4) NOT NULL DEFAULT 0,
  "valor bc icms" numeric(18,4) NOT NULL DEFAULT 0, "valor icms" numeric(18,4) NOT NULL DEFAULT 0,
  "valor bc icms st" numeric(18,4) NOT NULL DEFAULT 0, "valor icms st" numeric(18,4) NOT NULL DEFAULT 0,
  "valor ipi" numeric(18,4) NOT NULL DEFAULT 0, "valor pis" numeric(18,4) NOT NULL DEFAULT 0,
  "valor cofins" numeric(18,4) NOT NULL DEFAULT 0, "valor pis st" numeric(18,4) NOT NULL DEFAULT 0,
  "valor cofins st" numeric(18,4) NOT NULL DEFAULT 0, combustivel boolean NOT NULL DEFAULT false,
  cancelada boolean NOT NULL DEFAULT false, "agua energia gas telefone" varchar NOT NULL DEFAULT '',
  inutilizada boolean NOT NULL DEFAULT false, "incide pis cofins" boolean NOT NULL DEFAULT false,
  PRIMARY KEY (empresa, "data da emissao", "codigo do modelo", serie, numero, "codigo do participante"));
CREATE TABLE movimentonotafiscalitem (
  empresa smallint NOT NULL DEFAULT 0, "data da emissao" date, "codigo do modelo" varchar NOT NULL DEFAULT '',
  serie varchar NOT NULL DEFAULT '', numero varchar NOT NULL DEFAULT '', "codigo do participante" int NOT NULL DEFAULT 0,
  ordem smallint NOT NULL DEFAULT 0, entrada boolean NOT NULL DEFAULT false, saida boolean NOT NULL DEFAULT false,
  "movimentacao fisica" boolean NOT NULL DEFAULT false, cfop varchar NOT NULL DEFAULT '',
  "codigo da natureza de operacao" varchar NOT NULL DEFAULT '',
  "codigo da conta analitica contabil" varchar NOT NULL DEFAULT '', "codigo do produto" smallint NOT NULL DEFAULT 0,
  "valor unitario" numeric(18,4) NOT NULL DEFAULT 0, quantidade numeric(18,4) NOT NULL DEFAULT 0,
  "valor total" numeric(18,4) NOT NULL DEFAULT 0, "valor desconto" numeric(18,4) NOT NULL DEFAULT 0,
  "cst do icms" smallint NOT NULL DEFAULT 0, "valor bc icms" numeric(18,4) NOT NULL DEFAULT 0,
  "aliquota icms" numeric(18,4) NOT NULL DEFAULT 0, "valor icms" numeric(18,4) NOT NULL DEFAULT 0,
  "valor bc icms st" numeric(18,4) NOT NULL DEFAULT 0, "aliquota icms st" numeric(18,4) NOT NULL DEFAULT 0,
  "valor icms st" numeric(18,4) NOT NULL DEFAULT 0, "apuracao do ipi mensal" boolean NOT NULL DEFAULT false,
  "codigo de enquadramento do ipi" varchar NOT NULL DEFAULT '', "cst ipi" varchar NOT NULL DEFAULT '',
  "valor bc ipi" numeric(18,4) NOT NULL DEFAULT 0, "aliquota ipi" numeric(18,4) NOT NULL DEFAULT 0,
  "valor ipi" numeric(18,4) NOT NULL DEFAULT 0, "cst pis" smallint NOT NULL DEFAULT 0,
  "valor bc pis" numeric(18,4) NOT NULL DEFAULT 0, "aliquota pis" numeric(18,4) NOT NULL DEFAULT 0,
  "quantidade bc pis" numeric(18,4) NOT NULL DEFAULT 0, "valor aliquota pis" numeric(18,4) NOT NULL DEFAULT 0,
  "valor pis" numeric(18,4) NOT NULL DEFAULT 0, "cst cofins" smallint NOT NULL DEFAULT 0,
  "valor bc cofins" numeric(18,4) NOT NULL DEFAULT 0, "aliquota cofins" numeric(18,4) NOT NULL DEFAULT 0,
  "quantidade bc cofins" numeric(18,4) NOT NULL DEFAULT 0, "valor aliquota cofins" numeric(18,4) NOT NULL DEFAULT 0,
  "valor cofins" numeric(18,4) NOT NULL DEFAULT 0, "numero do tanque" smallint NOT NULL DEFAULT 0,
  cancelada boolean NOT NULL DEFAULT false, "valor nao tributado reducao bc icms" numeric(18,4) NOT NULL DEFAULT 0,
  "data da entrada" date,
  PRIMARY KEY (empresa, "data da emissao", "codigo do modelo", serie, numero, "codigo do participante", ordem));
CREATE TABLE movimentoreducaoz (
  empresa smallint NOT NULL DEFAULT 0, data date, numero int NOT NULL DEFAULT 0,
  "ecf numero" smallint NOT NULL DEFAULT 0, "contagem de operacao inicial" int NOT NULL DEFAULT 0,
  "contagem de operacao final" int NOT NULL DEFAULT 0, "totalizador geral final" numeric(18,4) NOT NULL DEFAULT 0,
  "totalizador geral inicial" numeric(18,4) NOT NULL DEFAULT 0, "cancelamento de item" numeric(18,4) NOT NULL DEFAULT 0,
  "valor contabil" numeric(18,4) NOT NULL DEFAULT 0, isentas numeric(18,4) NOT NULL DEFAULT 0,
  "substituicao tributaria" numeric(18,4) NOT NULL DEFAULT 0, "icms 17" numeric(18,4) NOT NULL DEFAULT 0,
  "contador de reducoes z" int NOT NULL DEFAULT 0, "observacao 1" varchar NOT NULL DEFAULT '',
  "observacao 2" varchar NOT NULL DEFAULT '', "icms 12" numeric(18,4) NOT NULL DEFAULT 0,
  "contagem de reinicio de operacao" int NOT NULL DEFAULT 0, desconto numeric(18,4) NOT NULL DEFAULT 0,
  acrescimo numeric(18,4) NOT NULL DEFAULT 0, "nao incidencia" numeric(18,4) NOT NULL DEFAULT 0,
  "icms 3" numeric(18,4) NOT NULL DEFAULT 0, "icms 7" numeric(18,4) NOT NULL DEFAULT 0,
  "icms 25" numeric(18,4) NOT NULL DEFAULT 0, "icms 13" numeric(18,4) NOT NULL DEFAULT 0,
  "icms 19" numeric(18,4) NOT NULL DEFAULT 0, PRIMARY KEY (empresa, "ecf numero", data, numero));
CREATE TABLE movimentouploadsped (
  empresa smallint NOT NULL DEFAULT 0, "data de competencia" date, "arquivo original" boolean NOT NULL DEFAULT false,
  "tipo de sped" smallint NOT NULL DEFAULT 0, "data do upload" timestamp, "nome do arquivo" varchar NOT NULL DEFAULT '',
  "caminho do container" varchar NOT NULL DEFAULT '', "codigo do usuario" smallint NOT NULL DEFAULT 0,
  "arquivo com lmc" boolean NOT NULL DEFAULT false, "arquivo com cupom fiscal" boolean NOT NULL DEFAULT false,
  "arquivo com inventario" boolean NOT NULL DEFAULT false, observacao varchar NOT NULL DEFAULT '',
  "sequencial do upload" int NOT NULL DEFAULT 0);
CREATE TABLE produto (
  empresa smallint NOT NULL DEFAULT 0, codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '',
  "codigo de barra" varchar NOT NULL DEFAULT '', unidade varchar NOT NULL DEFAULT '',
  "tipo de produto" smallint NOT NULL DEFAULT 0, "codigo ncm" varchar NOT NULL DEFAULT '',
  "codigo do genero" smallint NOT NULL DEFAULT 0, "codigo do servico" smallint NOT NULL DEFAULT 0,
  "codigo da aliquota" smallint NOT NULL DEFAULT 0, "percentual da aliquota" numeric(18,4) NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', "data da alteracao" timestamp,
  "codigo do grupo" smallint NOT NULL DEFAULT 0, "codigo anp" varchar NOT NULL DEFAULT '', PRIMARY KEY (empresa, codigo));
CREATE TABLE produtogrupo (
  empresa smallint NOT NULL DEFAULT 0, codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '',
  "cst de entrada" varchar NOT NULL DEFAULT '', "cfop de entrada" varchar NOT NULL DEFAULT '',
  "cst de saida" varchar NOT NULL DEFAULT '', "cfop de saida" varchar NOT NULL DEFAULT '',
  "cst cofins entrada" varchar NOT NULL DEFAULT '', "cst pis entrada" varchar NOT NULL DEFAULT '',
  "cst cofins saida" varchar NOT NULL DEFAULT '', "cst pis saida" varchar NOT NULL DEFAULT '',
  "aliquota cofins" numeric(18,4) NOT NULL DEFAULT 0, "aliquota pis" numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, codigo));
CREATE TABLE produtoinventario (
  empresa smallint NOT NULL DEFAULT 0, data date, codigo smallint NOT NULL DEFAULT 0,
  quantidade numeric(18,4) NOT NULL DEFAULT 0, "preco de custo" numeric(18,4) NOT NULL DEFAULT 0,
  "preco de venda" numeric(18,4) NOT NULL DEFAULT 0, unidade varchar NOT NULL DEFAULT '',
  PRIMARY KEY (empresa, data, codigo));
CREATE TABLE situacaodocumentofiscal (
  codigo varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '', PRIMARY KEY (codigo));
CREATE TABLE tipoemailpadrao (
  codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '', "tipo destinatario" varchar NOT NULL DEFAULT '',
  acao varchar NOT NULL DEFAULT '', PRIMARY KEY (codigo));
CREATE TABLE unidadefederacao (
  codigo varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '', indice smallint NOT NULL DEFAULT 0,
  "codigo ibge" smallint NOT NULL DEFAULT 0, PRIMARY KEY (codigo));
CREATE TABLE unidademedida (
  codigo varchar NOT NULL DEFAULT '', descricao varchar NOT NULL DEFAULT '', PRIMARY KEY (codigo));
CREATE TABLE usuarioweb (
  codigo smallint NOT NULL DEFAULT 0, "nome para login" varchar NOT NULL DEFAULT '', senha varchar NOT NULL DEFAULT '',
  "codigo do nivel de acesso" smallint NOT NULL DEFAULT 0, ativo boolean NOT NULL DEFAULT false, PRIMARY KEY (codigo));
CREATE TABLE nivelacesso (
  codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '', PRIMARY KEY (codigo));
CREATE TABLE administradoracartao (
  empresa smallint NOT NULL DEFAULT 0, codigo int NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '',
  cnpj varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '', numero varchar NOT NULL DEFAULT '',
  complemento varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '',
  estado varchar NOT NULL DEFAULT '', "codigo cartao debito" smallint NOT NULL DEFAULT 0,
  "codigo cartao credito" smallint NOT NULL DEFAULT 0, "cartao proprio" boolean NOT NULL DEFAULT false,
  PRIMARY KEY (empresa, codigo));
CREATE TABLE bomba (
  empresa smallint NOT NULL DEFAULT 0, codigo smallint NOT NULL DEFAULT 0, serie varchar NOT NULL DEFAULT '',
  fabricante varchar NOT NULL DEFAULT '', modelo varchar NOT NULL DEFAULT '',
  "leitura digital" boolean NOT NULL DEFAULT false, PRIMARY KEY (empresa, codigo));
CREATE TABLE bombabico (
  empresa smallint NOT NULL DEFAULT 0, "codigo da bomba" smallint NOT NULL DEFAULT 0, codigo smallint NOT NULL DEFAULT 0,
  "codigo do produto" smallint NOT NULL DEFAULT 0, "codigo do tanque" smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, "codigo da bomba", codigo));
CREATE TABLE bombalacre (
  empresa smallint NOT NULL DEFAULT 0, "codigo da bomba" smallint NOT NULL DEFAULT 0, numero varchar NOT NULL DEFAULT '',
  "data de aplicacao" date);
