-- Database of the turnstile program: the tables and columns its SQL names, and the stored
-- procedures it calls. Batches are separated by "go" lines. stubs/SqlServer applies this file
-- when it creates a new database file.

create table cad_dono (
    cod_modelo_catraca smallint,
    recado varchar(200),
    liberacao_manual varchar(1),
    impressao_treino_mensalidade_atrasada varchar(1),
    nomeproprietario varchar(100),
    ip_catraca varchar(50),
    nome_impressora varchar(100),
    qtd_carecteres_por_linhas smallint,
    utilizar_impressora_termica bit,
    imprimir_treino bit,
    imprimir_a_vontade bit,
    nao_imprimir_treino bit,
    imprimir_aviso_de_aluno_sem_treino bit,
    imprimir_data_proxima_avaliacao bit,
    imprimir_propaganda bit,
    agrupar_exercicios bit
)
go
create table cad_clientes_config (
    tipo_treino varchar(1),
    recebimento_simples bit,
    limitar_acesso bit,
    tirar_foto bit,
    qtd_acessos_permitidos smallint,
    intervalo_acessos smallint,
    permitir_carencia bit,
    qtd_carencia smallint,
    mostrar_codigo bit,
    utiliza_cartao bit
)
go
create table cad_clientes (
    cod_cli smallint primary key,
    nome varchar(100),
    cod_cartao bigint,
    dd0 text,
    qtd_dias_treino smallint default 0,
    qtd_dias_feito smallint default 0,
    intervalo_exercicio varchar(20),
    intervalo_serie varchar(20),
    obs_treino varchar(500),
    bloquear_acesso bit,
    acesso_livre bit,
    qtd_dias_restricao smallint,
    restricao_por_horario bit,
    restricao_por_qtd_acesso bit
)
go
create table cad_clientes_bloqueados (
    cod_cli smallint,
    mensagem varchar(200)
)
go
create table cad_clientes_controle_acesso (
    cod_cli smallint,
    dia smallint,
    hora_i varchar(5),
    hora_f varchar(5)
)
go
create table cad_clientes_controle_treino (
    cod_cli smallint,
    dia smallint,
    data datetime,
    pacote_atual smallint default 0,
    repeticao_atual smallint default 0,
    treino_atual smallint default 0
)
go
create table cad_clientes_treinos (
    id int,
    cod_cli smallint,
    dia smallint,
    cod_exercicio int,
    qtd smallint,
    series smallint,
    peso float,
    digitacao varchar(100)
)
go
create table cad_formularios_tamanho (
    id_catraca smallint,
    altura int,
    largura int,
    posicao_x int,
    posicao_y int
)
go
create table cad_funcionario (
    cod_fun smallint primary key,
    nome varchar(100),
    senha varchar(20),
    ativo bit,
    adm bit,
    usuario bit
)
go
create table cad_funcionario_catraca (
    cod_fun smallint
)
go
create table cad_modelo_dia_semana (
    id_exercicio int,
    ativo bit,
    especifico_patologia bit
)
go
create table cad_modelo_dia_semana_exercicios (
    id int,
    id_exercicio int,
    dia smallint,
    cod_exercicio int,
    qtd smallint,
    series smallint,
    peso float,
    digitacao varchar(100)
)
go
create table cad_exercicio (
    cod_exercicio int primary key,
    cod_gp_ex int,
    nome varchar(100),
    tipo varchar(1),
    ativo bit
)
go
create table cad_exercicio_grupo (
    cod_gp_ex int primary key,
    nome varchar(100)
)
go
create table mov_frequencia (
    id int primary key,
    cod_cli smallint,
    data datetime,
    hora varchar(5),
    liberacao_manual smallint
)
go
create table mov_acessos_especificos (
    cod_cli smallint,
    data_i datetime,
    data_f datetime,
    tipo_mov smallint
)
go
create table mov_funcao_sf (
    id_catraca smallint,
    funcao varchar(2),
    cod_cli smallint
)
go
create table mov_erros (
    erro text,
    cod_fun smallint
)
go
create table mov_avaliacoes (
    cod_cli smallint,
    proxima_avaliacao datetime
)
go
create table mov_recebimento (
    cod_cli smallint,
    de datetime,
    ate datetime
)
go

-- Fingerprint templates arrive in packets; dd0 is emptied first and each packet is added.
create procedure cad_clientes_atualiza_digital @cod_cli smallint, @digital text
as
update cad_clientes set dd0 = concat(dd0, @digital) where cod_cli = @cod_cli
go

-- Exercises of one day of the member's circuit; @listar_grupo = 1 keeps each group together.
create procedure cad_clientes_treinos_listar_especifico2 @cod_cli smallint, @dia smallint, @listar_grupo smallint = 0
as
select cad_clientes_treinos.dia, cad_exercicio_grupo.nome as grupo, cad_exercicio.nome, cad_exercicio.tipo,
    cad_clientes_treinos.qtd, cad_clientes_treinos.series, cad_clientes_treinos.peso, cad_clientes_treinos.digitacao
from cad_clientes_treinos
inner join cad_exercicio on cad_clientes_treinos.cod_exercicio = cad_exercicio.cod_exercicio
inner join cad_exercicio_grupo on cad_exercicio.cod_gp_ex = cad_exercicio_grupo.cod_gp_ex
where cad_clientes_treinos.cod_cli = @cod_cli and cad_clientes_treinos.dia = @dia and cad_exercicio.ativo = 1
order by case when @listar_grupo = 1 then cad_exercicio_grupo.nome end, cad_clientes_treinos.dia, cad_clientes_treinos.id
go

-- Period (de, ate) of the member's last payment.
create procedure mov_recebimento_listar_ultimo_pgto @cod_cli smallint
as
select top 1 de, ate from mov_recebimento where cod_cli = @cod_cli order by ate desc
go
