-- SGP SQL Server catalog of the station (sgp_data): cSgp* classes and SpedServidor's SQL.
CREATE TABLE empresas (
  codigo smallint NOT NULL DEFAULT 0, cgc varchar NOT NULL DEFAULT '');
CREATE TABLE cliente (
  codigo int NOT NULL DEFAULT 0, "razao social" varchar NOT NULL DEFAULT '', cgc varchar NOT NULL DEFAULT '',
  cpf varchar NOT NULL DEFAULT '', "inscricao estadual" varchar NOT NULL DEFAULT '',
  endereco varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '',
  uf varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '',
  fax varchar NOT NULL DEFAULT '', email varchar NOT NULL DEFAULT '', "data da alteracao" timestamp);
CREATE TABLE fornecedor (
  empresa smallint NOT NULL DEFAULT 0, codigo int NOT NULL DEFAULT 0, "razao social" varchar NOT NULL DEFAULT '',
  cgc varchar NOT NULL DEFAULT '', cpf varchar NOT NULL DEFAULT '', "inscricao estadual" varchar NOT NULL DEFAULT '',
  endereco varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '',
  uf varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '',
  fax varchar NOT NULL DEFAULT '', email varchar NOT NULL DEFAULT '', "data da alteracao" timestamp);
CREATE TABLE produto (
  "codigo do grupo" smallint NOT NULL DEFAULT 0, codigo int NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '',
  unidade varchar NOT NULL DEFAULT '', "preco de venda" numeric(18,4) NOT NULL DEFAULT 0,
  "preco de custo anterior" numeric(18,4) NOT NULL DEFAULT 0, "preco de custo" numeric(18,4) NOT NULL DEFAULT 0,
  "preco de custo medio" numeric(18,4) NOT NULL DEFAULT 0, "estoque minimo" numeric(18,4) NOT NULL DEFAULT 0,
  "estoque maximo" numeric(18,4) NOT NULL DEFAULT 0, "estoque fisico" numeric(18,4) NOT NULL DEFAULT 0,
  "data da ultima compra" date, "data do acerto" date, comissao boolean NOT NULL DEFAULT false,
  inativo boolean NOT NULL DEFAULT false, "codigo da aliquota" smallint NOT NULL DEFAULT 0,
  "codigo do subgrupo" smallint NOT NULL DEFAULT 0, "margem de lucro desejada" numeric(18,4) NOT NULL DEFAULT 0,
  "exclusivo posto" boolean NOT NULL DEFAULT false, "exclusivo loja" boolean NOT NULL DEFAULT false,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', "codigo de barra" varchar NOT NULL DEFAULT '',
  "desconto especial" numeric(18,4) NOT NULL DEFAULT 0, "percentual da comissao" numeric(18,4) NOT NULL DEFAULT 0,
  "imprime cupom fiscal" boolean NOT NULL DEFAULT false, "comissao em percentual" boolean NOT NULL DEFAULT false,
  "cst icms" smallint NOT NULL DEFAULT 0, "cst ipi" smallint NOT NULL DEFAULT 0,
  "cst cofins" smallint NOT NULL DEFAULT 0, "cst pis" smallint NOT NULL DEFAULT 0,
  "codigo ncm" varchar NOT NULL DEFAULT '', "tipo de produto" smallint NOT NULL DEFAULT 0,
  "codigo do servico" smallint NOT NULL DEFAULT 0, "data da alteracao" timestamp,
  "codigo anp" varchar NOT NULL DEFAULT '');
CREATE TABLE grupo (
  codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '');
CREATE TABLE aliquota (
  codigo smallint NOT NULL DEFAULT 0, "codigo fiscal" varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '',
  "aliquota do imposto" numeric(18,4) NOT NULL DEFAULT 0, "serie ecf" varchar NOT NULL DEFAULT '');
CREATE TABLE conversaoprodutodepara (
  "codigo cerrado" int NOT NULL DEFAULT 0, "codigo sistema anterior" int NOT NULL DEFAULT 0);
CREATE TABLE movimento_cupom_fiscal (
  empresa smallint NOT NULL DEFAULT 0, "numero do cupom" int NOT NULL DEFAULT 0, data date, "data do cupom" date,
  ordem smallint NOT NULL DEFAULT 0, hora time, periodo varchar NOT NULL DEFAULT '',
  "tipo do movimento" varchar NOT NULL DEFAULT '', "codigo do cliente" int NOT NULL DEFAULT 0,
  "codigo do conveniado" int NOT NULL DEFAULT 0, "codigo do produto" int NOT NULL DEFAULT 0,
  "valor unitario" numeric(18,4) NOT NULL DEFAULT 0, quantidade numeric(18,4) NOT NULL DEFAULT 0,
  "valor total" numeric(18,4) NOT NULL DEFAULT 0, "forma de pagamento" smallint NOT NULL DEFAULT 0,
  "valor recebido" numeric(18,4) NOT NULL DEFAULT 0, "numero do cheque" varchar NOT NULL DEFAULT '',
  telefone varchar NOT NULL DEFAULT '', "cupom cancelado" boolean NOT NULL DEFAULT false,
  "item cancelado" boolean NOT NULL DEFAULT false, operador smallint NOT NULL DEFAULT 0,
  "codigo da aliquota" smallint NOT NULL DEFAULT 0, "valor do desconto" numeric(18,4) NOT NULL DEFAULT 0,
  nome varchar NOT NULL DEFAULT '', "cpf cnpj" varchar NOT NULL DEFAULT '',
  "tipo de combustivel" varchar NOT NULL DEFAULT '', "codigo da ecf" smallint NOT NULL DEFAULT 0,
  "codigo do grupo" smallint NOT NULL DEFAULT 0, "tipo do subestoque" smallint NOT NULL DEFAULT 0,
  "valor desconto embutido" numeric(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, "codigo da ecf", data, "numero do cupom", ordem));
CREATE TABLE movimento_cupom_fiscal_item (
  empresa smallint NOT NULL DEFAULT 0, "numero do cupom" int NOT NULL DEFAULT 0, data date,
  ordem smallint NOT NULL DEFAULT 0, "codigo do produto" int NOT NULL DEFAULT 0,
  "valor unitario" numeric(18,4) NOT NULL DEFAULT 0, quantidade numeric(18,4) NOT NULL DEFAULT 0,
  "valor total" numeric(18,4) NOT NULL DEFAULT 0, "item cancelado" boolean NOT NULL DEFAULT false,
  "valor do desconto" numeric(18,4) NOT NULL DEFAULT 0, "valor do acrescimo" numeric(18,4) NOT NULL DEFAULT 0,
  "desconto embutido" boolean NOT NULL DEFAULT false, periodo smallint NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', "codigo da ecf" smallint NOT NULL DEFAULT 0,
  "codigo da aliquota" smallint NOT NULL DEFAULT 0, "codigo do grupo" smallint NOT NULL DEFAULT 0,
  PRIMARY KEY (empresa, "codigo da ecf", data, "numero do cupom", ordem));
CREATE TABLE movimentonotafiscalsaidacabecalho (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do documento" varchar NOT NULL DEFAULT '',
  serie varchar NOT NULL DEFAULT '', numero int NOT NULL DEFAULT 0, "codigo de cliente" int NOT NULL DEFAULT 0,
  cfop varchar NOT NULL DEFAULT '', "valor total" numeric(18,4) NOT NULL DEFAULT 0,
  cancelada boolean NOT NULL DEFAULT false);
CREATE TABLE movimentonotafiscalsaidaitem (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do documento" varchar NOT NULL DEFAULT '',
  serie varchar NOT NULL DEFAULT '', numero int NOT NULL DEFAULT 0, ordem smallint NOT NULL DEFAULT 0,
  "codigo de produto" int NOT NULL DEFAULT 0, cfop varchar NOT NULL DEFAULT '',
  quantidade numeric(18,4) NOT NULL DEFAULT 0, "preco de custo" numeric(18,4) NOT NULL DEFAULT 0,
  total numeric(18,4) NOT NULL DEFAULT 0, cancelado boolean NOT NULL DEFAULT false);
CREATE TABLE movimentonfe (
  empresa smallint NOT NULL DEFAULT 0, data date, serie varchar NOT NULL DEFAULT '', numero int NOT NULL DEFAULT 0,
  "numero da recepcao" varchar NOT NULL DEFAULT '');
CREATE TABLE movimentonfesaidainutilizada (
  empresa smallint NOT NULL DEFAULT 0, data date, serie varchar NOT NULL DEFAULT '',
  "numero inicial" int NOT NULL DEFAULT 0, "numero final" int NOT NULL DEFAULT 0);
CREATE TABLE mapa_resumo (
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
  "icms 19" numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE cartao_credito (
  codigo smallint NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '');
CREATE TABLE movimento_cartao_credito (
  empresa smallint NOT NULL DEFAULT 0, "codigo do cartao" smallint NOT NULL DEFAULT 0, "data de emissao" date,
  periodo varchar NOT NULL DEFAULT '', "tipo do movimento" varchar NOT NULL DEFAULT '',
  "numero do lancamento" smallint NOT NULL DEFAULT 0, "data do vencimento" date, valor numeric(18,4) NOT NULL DEFAULT 0,
  "numero do cartao" varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '',
  "taxa administrativa" numeric(18,4) NOT NULL DEFAULT 0, "numero do movimento do caixa" int NOT NULL DEFAULT 0,
  "numero da ilha" smallint NOT NULL DEFAULT 0, autorizacao varchar NOT NULL DEFAULT '', nsu varchar NOT NULL DEFAULT '');
CREATE TABLE baixa_cartao_credito (
  empresa smallint NOT NULL DEFAULT 0, "codigo do cartao" smallint NOT NULL DEFAULT 0, "data de emissao" date,
  periodo varchar NOT NULL DEFAULT '', "tipo do movimento" varchar NOT NULL DEFAULT '',
  "numero do lancamento" smallint NOT NULL DEFAULT 0, "data do vencimento" date, valor numeric(18,4) NOT NULL DEFAULT 0,
  "numero do cartao" varchar NOT NULL DEFAULT '', nome varchar NOT NULL DEFAULT '',
  "taxa administrativa" numeric(18,4) NOT NULL DEFAULT 0, "numero do movimento do caixa" int NOT NULL DEFAULT 0,
  "numero da ilha" smallint NOT NULL DEFAULT 0, autorizacao varchar NOT NULL DEFAULT '', nsu varchar NOT NULL DEFAULT '',
  "valor administrativo" numeric(18,4) NOT NULL DEFAULT 0, "numero do movimento do caixa baixa" int NOT NULL DEFAULT 0,
  "data da baixa" date);
CREATE TABLE entrada_combustivel_lmc (
  empresa smallint NOT NULL DEFAULT 0, data date, "numero da nota" int NOT NULL DEFAULT 0,
  serie varchar NOT NULL DEFAULT '', "codigo do fornecedor" int NOT NULL DEFAULT 0,
  "codigo do tanque" smallint NOT NULL DEFAULT 0, "codigo do produto" int NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', quantidade numeric(18,4) NOT NULL DEFAULT 0,
  "valor unitario" numeric(18,4) NOT NULL DEFAULT 0, "valor total" numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE movimento_bomba_lmc (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo da bomba" smallint NOT NULL DEFAULT 0,
  "codigo do bico" smallint NOT NULL DEFAULT 0, "codigo do tanque" smallint NOT NULL DEFAULT 0,
  "codigo do produto" int NOT NULL DEFAULT 0, "tipo de combustivel" char(2) NOT NULL DEFAULT '',
  abertura numeric(18,4) NOT NULL DEFAULT 0, encerrante numeric(18,4) NOT NULL DEFAULT 0,
  afericao numeric(18,4) NOT NULL DEFAULT 0, "quantidade da saida" numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE medicao_combustivel_lmc (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do tanque" smallint NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', quantidade numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE inventario_contabil (
  empresa smallint NOT NULL DEFAULT 0, data date, "codigo do produto" int NOT NULL DEFAULT 0,
  unidade varchar NOT NULL DEFAULT '', quantidade numeric(18,4) NOT NULL DEFAULT 0,
  "preco de custo" numeric(18,4) NOT NULL DEFAULT 0, "preco de venda" numeric(18,4) NOT NULL DEFAULT 0);
CREATE TABLE entradaprodutocabecalho (
  empresa smallint NOT NULL DEFAULT 0, "data da entrada" date, "data da emissao" date,
  modelo varchar NOT NULL DEFAULT '', serie varchar NOT NULL DEFAULT '', "numero do documento" int NOT NULL DEFAULT 0,
  "codigo do fornecedor" int NOT NULL DEFAULT 0, "tipo da entrada" smallint NOT NULL DEFAULT 0,
  "chave da nfe" varchar NOT NULL DEFAULT '', "valor total" numeric(18,4) NOT NULL DEFAULT 0,
  "valor produtos" numeric(18,4) NOT NULL DEFAULT 0, "valor desconto" numeric(18,4) NOT NULL DEFAULT 0,
  "valor frete" numeric(18,4) NOT NULL DEFAULT 0, "valor seguro" numeric(18,4) NOT NULL DEFAULT 0,
  "valor outras despesas" numeric(18,4) NOT NULL DEFAULT 0, "valor bc icms" numeric(18,4) NOT NULL DEFAULT 0,
  "valor icms" numeric(18,4) NOT NULL DEFAULT 0, "valor bc icms st" numeric(18,4) NOT NULL DEFAULT 0,
  "valor icms st" numeric(18,4) NOT NULL DEFAULT 0, "valor ipi" numeric(18,4) NOT NULL DEFAULT 0,
  cancelada boolean NOT NULL DEFAULT false, "codigo de consumo" varchar NOT NULL DEFAULT '',
  "tipo de ligacao da energia" varchar NOT NULL DEFAULT '', "codigo grupo tensao da energia" varchar NOT NULL DEFAULT '');
CREATE TABLE entradaprodutoitem (
  empresa smallint NOT NULL DEFAULT 0, "data da entrada" date, modelo varchar NOT NULL DEFAULT '',
  serie varchar NOT NULL DEFAULT '', "numero do documento" int NOT NULL DEFAULT 0,
  "codigo do fornecedor" int NOT NULL DEFAULT 0, ordem smallint NOT NULL DEFAULT 0,
  "codigo do produto" int NOT NULL DEFAULT 0, cfop varchar NOT NULL DEFAULT '',
  quantidade numeric(18,4) NOT NULL DEFAULT 0, "valor unitario" numeric(18,4) NOT NULL DEFAULT 0,
  "valor total" numeric(18,4) NOT NULL DEFAULT 0, "valor desconto" numeric(18,4) NOT NULL DEFAULT 0,
  "cst icms" smallint NOT NULL DEFAULT 0, "valor bc icms" numeric(18,4) NOT NULL DEFAULT 0,
  "aliquota icms" numeric(18,4) NOT NULL DEFAULT 0, "valor icms" numeric(18,4) NOT NULL DEFAULT 0,
  "valor bc icms st" numeric(18,4) NOT NULL DEFAULT 0, "valor icms st" numeric(18,4) NOT NULL DEFAULT 0,
  "valor ipi" numeric(18,4) NOT NULL DEFAULT 0, cancelado boolean NOT NULL DEFAULT false);
CREATE TABLE movimentonfecupom (
  empresa smallint NOT NULL DEFAULT 0, data date, serie varchar NOT NULL DEFAULT '', numero int NOT NULL DEFAULT 0,
  "codigo da ecf" smallint NOT NULL DEFAULT 0, "numero do cupom" int NOT NULL DEFAULT 0, "data do cupom" date,
  "cupom nominal" boolean NOT NULL DEFAULT false, "valor total" numeric(18,4) NOT NULL DEFAULT 0);
