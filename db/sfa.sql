-- Sfa database (catalog sfa): Mesa and Movimento_Mesa (cSfaMesa, cSfaMovimentoMesa).
CREATE TABLE mesa (
  codigo int NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '', estado varchar NOT NULL DEFAULT '',
  cep varchar NOT NULL DEFAULT '', cnpj varchar NOT NULL DEFAULT '', "inscricao estadual" varchar NOT NULL DEFAULT '',
  telefone varchar NOT NULL DEFAULT '', regiao int NOT NULL DEFAULT 0, "tipo de mesa" int NOT NULL DEFAULT 0,
  "data ultima locacao" date, "data ultimo acerto" date, desconto numeric(18,4) NOT NULL DEFAULT 0,
  percentual numeric(18,4) NOT NULL DEFAULT 0, observacao varchar NOT NULL DEFAULT '',
  "numero do relogio" int NOT NULL DEFAULT 0, "identidade do cliente" varchar NOT NULL DEFAULT '',
  celular varchar NOT NULL DEFAULT '', cpf varchar NOT NULL DEFAULT '', "data de nascimento" date,
  "valor da partida" numeric(18,4) NOT NULL DEFAULT 0, "data da alteracao" date, "id sincronismo" int NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo));
CREATE TABLE movimento_mesa (
  codigo smallint NOT NULL DEFAULT 0, data date, "numero registro anterior" int NOT NULL DEFAULT 0,
  "numero registro atual" int NOT NULL DEFAULT 0, "quantidade de partida" int NOT NULL DEFAULT 0,
  desconto smallint NOT NULL DEFAULT 0, "valor partida" numeric(18,4) NOT NULL DEFAULT 0,
  "valor a pagar" numeric(18,4) NOT NULL DEFAULT 0, "valor debito anterior" numeric(18,4) NOT NULL DEFAULT 0,
  "data do pagamento" date, "valor do juros" numeric(18,4) NOT NULL DEFAULT 0,
  "valor pago" numeric(18,4) NOT NULL DEFAULT 0, "valor restante" numeric(18,4) NOT NULL DEFAULT 0,
  "codigo da regiao" smallint NOT NULL DEFAULT 0, "identidade do cliente" varchar NOT NULL DEFAULT '',
  endereco varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '',
  uf varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '', telefone varchar NOT NULL DEFAULT '',
  celular varchar NOT NULL DEFAULT '', "id agendamento" int NOT NULL DEFAULT 0, "id sincronismo" int NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo, data));
