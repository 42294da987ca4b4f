-- Mobile database (catalog mobile): BI_Mesa and BI_Movimento_Mesa (cSfanMesa, cSfanMovimentoMesa).
CREATE TABLE bi_mesa (
  id int NOT NULL DEFAULT 0, nome varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '',
  bairro varchar NOT NULL DEFAULT '', cidade varchar NOT NULL DEFAULT '', uf varchar NOT NULL DEFAULT '',
  cep varchar NOT NULL DEFAULT '', cnpj varchar NOT NULL DEFAULT '', inscricao_estadual varchar NOT NULL DEFAULT '',
  telefone varchar NOT NULL DEFAULT '', id_regiao int NOT NULL DEFAULT 0, id_tipo_mesa int NOT NULL DEFAULT 0,
  data_ultima_locacao date, data_ultimo_acerto date, desconto numeric(18,4) NOT NULL DEFAULT 0,
  percentual_recebimento numeric(18,4) NOT NULL DEFAULT 0, observacao varchar NOT NULL DEFAULT '',
  numero_relogio int NOT NULL DEFAULT 0, identidade varchar NOT NULL DEFAULT '', celular varchar NOT NULL DEFAULT '',
  cpf varchar NOT NULL DEFAULT '', data_nascimento date, data_alteracao timestamp,
  valor_partida numeric(18,4) NOT NULL DEFAULT 0, id_sincronismo int NOT NULL DEFAULT 0, PRIMARY KEY (id));
CREATE TABLE bi_movimento_mesa (
  id_mesa smallint NOT NULL DEFAULT 0, data date, numero_registro_anterior int NOT NULL DEFAULT 0,
  numero_registro_atual int NOT NULL DEFAULT 0, quantidade_partida int NOT NULL DEFAULT 0,
  desconto smallint NOT NULL DEFAULT 0, valor_partida numeric(18,4) NOT NULL DEFAULT 0,
  valor_a_pagar numeric(18,4) NOT NULL DEFAULT 0, valor_debito_anterior numeric(18,4) NOT NULL DEFAULT 0,
  data_pagamento date, valor_juros numeric(18,4) NOT NULL DEFAULT 0, valor_pago numeric(18,4) NOT NULL DEFAULT 0,
  valor_restante numeric(18,4) NOT NULL DEFAULT 0, latitude numeric(18,4) NOT NULL DEFAULT 0,
  longitude numeric(18,4) NOT NULL DEFAULT 0, id_regiao smallint NOT NULL DEFAULT 0,
  identidade varchar NOT NULL DEFAULT '', endereco varchar NOT NULL DEFAULT '', bairro varchar NOT NULL DEFAULT '',
  cidade varchar NOT NULL DEFAULT '', uf varchar NOT NULL DEFAULT '', cep varchar NOT NULL DEFAULT '',
  telefone varchar NOT NULL DEFAULT '', celular varchar NOT NULL DEFAULT '', id_agendamento int NOT NULL DEFAULT 0,
  id_sincronismo int NOT NULL DEFAULT 0, PRIMARY KEY (id_mesa, data));
