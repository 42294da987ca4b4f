-- Cloud copy of the SGP catalog (sgp_nuvem): IntegracaoNuvem, MovimentoCat52 and the tables the integration copies.
-- The copied tables have the same definitions as in sgp_data.sql (the integration copies rows column by column): change both together.
-- IntegracaoNuvem: one row per change still to apply to the station's catalog. [Nome da Tabela]: MovimentoCupomFiscal, MovimentoCupomFiscalItem,
-- Produto, EntradaProdutoCabecalho, EntradaProdutoItem or Entrada_Combustivel_LMC. [Chave de Acesso]: the key values joined by |@|, in this order:
-- cupom (and item) Empresa, Codigo da Ecf, Data (dd/MM/yyyy), Numero do Cupom, Ordem; Produto Codigo; EntradaProdutoCabecalho Empresa, Codigo do
-- Fornecedor, Numero do Documento, Serie, Modelo (the item adds Ordem); Entrada_Combustivel_LMC Empresa, Data, Numero da Nota, Tipo de Combustivel.
-- [Tipo de Operacao]: 1 insert, 2 update (both copy the row found under the key here), 3 delete (the key alone). [Integrado Em] stays NULL
-- until the change is applied. Data keeps whole seconds: cIntegracaoNuvem finds the row again by Data written to the second.
CREATE TABLE integracaonuvem (
  empresa smallint NOT NULL DEFAULT 0, data timestamp(0), "nome da tabela" varchar NOT NULL DEFAULT '',
  "chave de acesso" varchar NOT NULL DEFAULT '', "tipo de operacao" varchar NOT NULL DEFAULT '',
  "integrado em" timestamp);
CREATE TABLE movimentocat52 (
  empresa int NOT NULL DEFAULT 0, "codigo da ecf" int NOT NULL DEFAULT 0, data date,
  "nome do arquivo" varchar NOT NULL DEFAULT '', imagem bytea);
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
  cancelada boolean NOT NULL DEFAULT false);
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
CREATE TABLE entrada_combustivel_lmc (
  empresa smallint NOT NULL DEFAULT 0, data date, "numero da nota" int NOT NULL DEFAULT 0,
  serie varchar NOT NULL DEFAULT '', "codigo do fornecedor" int NOT NULL DEFAULT 0,
  "codigo do tanque" smallint NOT NULL DEFAULT 0, "codigo do produto" int NOT NULL DEFAULT 0,
  "tipo de combustivel" varchar NOT NULL DEFAULT '', quantidade numeric(18,4) NOT NULL DEFAULT 0,
  "valor unitario" numeric(18,4) NOT NULL DEFAULT 0, "valor total" numeric(18,4) NOT NULL DEFAULT 0);
