-- Attendance database schema (SQLite): every table the built program reads or
-- writes, with the columns it uses, and the stored queries it selects from by
-- name, written as views. Make a database with: sqlite3 <file> < Cronos.sql
--
-- Types: DATETIME for dates and times (text 'yyyy-MM-dd HH:mm:ss'; a time of
-- day is kept on 1899-12-30), INTEGER for whole numbers, codes and counters,
-- BOOLEAN for yes/no (-1/0), REAL for fractional numbers, TEXT for text.
-- Flags the program reads back as numbers through text (Val, "-1", <> 0) are
-- INTEGER. DiasProcEmpregado has no Horario1 column, so the program keeps to
-- its Horario path. DEFAULTs are given only where the program inserts rows
-- without the column and then selects on it.

CREATE TABLE Atrasos (
    Grupo INTEGER,
    CodigoFalta INTEGER,
    Activo BOOLEAN,
    Periodo INTEGER,
    Tipo INTEGER,
    AposCodigoFalta INTEGER,
    AtrasoDe DATETIME,
    AtrasoAte DATETIME,
    CodigoExtra INTEGER,
    JustificacaoExtra INTEGER,
    CreditoMensal DATETIME,
    CreditoDia DATETIME,
    LimiteOcorrenciasMes INTEGER
);

CREATE TABLE CentroCusto (
    CentroCusto TEXT,
    Descricao TEXT,
    ZonaTerritorial TEXT
);

-- Punch log of an Anviz terminal's Access file (/FICHEIROMDB=), read by the Anviz import.
CREATE TABLE CheckInOut (
    UserID INTEGER,
    CheckTime DATETIME
);

-- Punches of the collection database (/BASESQL=), read by the punch-file import.
CREATE TABLE Coleta (
    IdRelogio INTEGER,
    CodigoCartao TEXT,
    DataHora DATETIME
);

CREATE TABLE ConversaoFases (
    NumeroRelogio INTEGER,
    Funcao INTEGER,
    Fase INTEGER
);

CREATE TABLE ConversaoNumCartaoNumEmp (
    NumeroCartaoPonto INTEGER,
    NumeroEmpregado INTEGER,
    CodigoCartao TEXT,
    Visitante BOOLEAN DEFAULT 0,
    NumeroRelogio INTEGER,
    SenhaRelogio TEXT,
    SenhaNumCartaoRelogio TEXT,
    TipoUtilizador INTEGER,
    Activo BOOLEAN,
    GrupoHorarioAcesso INTEGER,
    HorariosAcesso TEXT,
    SincronizarDados BOOLEAN DEFAULT 0
);

-- No Horario1 column: the program takes its Horario path (see TemCampo).
CREATE TABLE DiasProcEmpregado (
    NumeroEmpregado INTEGER,
    Inicio DATETIME,
    DiadeSemana INTEGER,
    Horario INTEGER,
    Horario2 INTEGER,
    Horario3 INTEGER,
    HorarioDiaTrabalho INTEGER,
    FronteiraInicioFimDia DATETIME,
    CentroCusto TEXT,
    RegistosDia INTEGER
);

CREATE TABLE DiasProcessamento (
    Dia DATETIME,
    FronteiraInicioFimDia DATETIME,
    DiadeSemana INTEGER,
    Ano INTEGER,
    Mes INTEGER
);

CREATE TABLE ErrosImportacaoExportacao (
    NumeroRegisto INTEGER,
    DataHora DATETIME,
    Msg TEXT,
    Linha TEXT
);

CREATE TABLE EspecialidadesEscaloes (
    Escalao INTEGER,
    Grupo INTEGER,
    SubTurno BOOLEAN,
    LimiteInferiorTempoExtra DATETIME,
    NumeroHorasEscalao DATETIME,
    NumeroHorasNormais DATETIME,
    MaximoEscalaoMes INTEGER,
    MaximoEscalaoAno INTEGER,
    OrdemCompensacao INTEGER,
    Compensacao INTEGER,
    ControloExtras INTEGER,
    CodigoBancoHoras INTEGER,
    CodigoSubNocturno INTEGER,
    CodigoFaltaCompensada INTEGER,
    PercentagemBH REAL,
    LimiteFolgaHoras DATETIME,
    DescontarAlmoco INTEGER,
    AjudasCusto INTEGER,
    AjudasCustoDias INTEGER,
    SubAlimentacao INTEGER,
    ArredondarPara DATETIME,
    ArredondarDepoisDe DATETIME,
    ArredondarInicioPara DATETIME,
    ArredondarInicioDepoisDe DATETIME,
    ArredondarInicioSe DATETIME,
    ArredondarFimPara DATETIME,
    ArredondarFimDepoisDe DATETIME,
    ArredondarFimSe DATETIME,
    ArredondarDiaPara DATETIME,
    ArredondarDiaDepoisDe DATETIME
);

CREATE TABLE Exportacao (
    Interface INTEGER,
    DataInicio DATETIME,
    DataFim DATETIME
);

CREATE TABLE ExportacaoSeccao (
    Interface INTEGER,
    CodigoSeccao INTEGER,
    ComandoSql TEXT
);

CREATE TABLE Faltas (
    CodigoFalta INTEGER,
    Descricao TEXT,
    TipoFalta INTEGER,
    Funcao INTEGER,
    ServicoExterno BOOLEAN,
    Trabalho BOOLEAN,
    SubAlimentacao INTEGER,
    Compensacao INTEGER,
    UnidadeTempo TEXT,
    CodigoExtra INTEGER,
    CodigoExtra2 INTEGER,
    CodigoSubNocturno INTEGER,
    ArredondarPara DATETIME,
    ArredondarDepoisDe DATETIME,
    LimiteSuperiorTempoFalta DATETIME
);

CREATE TABLE Fases (
    Fase INTEGER,
    DescricaoFase TEXT,
    Activa BOOLEAN
);

CREATE TABLE FeriadosNacionais (
    Data DATETIME,
    ZonaTerritorial TEXT,
    Descricao TEXT
);

CREATE TABLE Firmas (
    Firma TEXT,
    Descricao TEXT,
    Activa BOOLEAN,
    Cliente BOOLEAN
);

CREATE TABLE FixaDiasSemana (
    Dia INTEGER,
    Seg INTEGER,
    Ter INTEGER,
    Qua INTEGER,
    Qui INTEGER,
    Sex INTEGER,
    Sab INTEGER,
    Dom INTEGER,
    Fer INTEGER,
    Vfer INTEGER,
    Des INTEGER
);

CREATE TABLE FixaFiltrosCondicoes (
    Codigo INTEGER,
    Conjuncao TEXT
);

CREATE TABLE FixaFiltrosOperadores (
    Codigo INTEGER,
    Descricao TEXT,
    Operador TEXT
);

CREATE TABLE FixaMeses (
    Mes INTEGER
);

CREATE TABLE FixaSubsidios (
    TipoSubsidio INTEGER,
    Activo BOOLEAN,
    MinimoHoras DATETIME
);

CREATE TABLE FixaTipoEmpregados (
    TipoEmpregado INTEGER,
    Visitante BOOLEAN,
    PequenoAlmoco BOOLEAN,
    Almoco BOOLEAN,
    Jantar BOOLEAN,
    Ceia BOOLEAN,
    Extras BOOLEAN
);

CREATE TABLE FixaTipoRefeicao (
    TipoRefeicao REAL,
    Descricao TEXT,
    Activo INTEGER,
    HoraInicio DATETIME,
    HoraFim DATETIME
);

CREATE TABLE FixaTiposEventos (
    TipoEvento INTEGER,
    UltimaExecucao DATETIME
);

CREATE TABLE FixaTiposFaltas (
    TipoFalta INTEGER,
    LimiteHorasAnual DATETIME,
    LimiteSuperiorTempoFalta DATETIME
);

CREATE TABLE FixaTiposHora (
    TipoHora INTEGER,
    Horas DATETIME,
    Meses INTEGER,
    Acumulacao INTEGER
);

CREATE TABLE HorarioEmpregado (
    NumeroEmpregado INTEGER,
    Data DATETIME,
    DataVigor DATETIME,
    Horario INTEGER,
    Turno INTEGER,
    Emissor INTEGER,
    OrdemTrabalho INTEGER,
    Oficina TEXT,
    EmpregadoSuplente INTEGER,
    Justificacao INTEGER,
    Activo BOOLEAN,
    RegistadoPor INTEGER
);

CREATE TABLE Horarios (
    Horario INTEGER,
    Descricao TEXT,
    TipoHorario INTEGER,
    Periodo INTEGER,
    Activo BOOLEAN,
    IdHorarioAcesso INTEGER,
    CodigoFalta INTEGER,
    CodigoExtra INTEGER,
    CodigoExtraCompensacao INTEGER,
    AtrasosGrupo INTEGER,
    TipoCompensacao INTEGER,
    UnidadeTempo TEXT,
    HorasSemanais REAL,
    HoraInicioFimDia DATETIME,
    HoraInicioDia DATETIME,
    HoraFimDia DATETIME,
    IniciofimDiaAutomatico BOOLEAN,
    ExportarInicioFimDiaPonto BOOLEAN,
    ToleranciaDia DATETIME,
    ToleranciaAnularTempos DATETIME,
    AnularTempDuranteRefeicao BOOLEAN,
    AnularTemposExtras BOOLEAN,
    AnularTemposExtrasSaldo BOOLEAN,
    TemposExtrasAnterioresA DATETIME,
    TemposExtrasPosterioresA DATETIME,
    CreditoMensal DATETIME,
    CreditoAnual DATETIME,
    MaximoBHMensal DATETIME,
    InserirPontoPrevisto INTEGER,
    ToleranciaPontoPrevisto DATETIME,
    InserirPontosEmFalta INTEGER,
    IntervaloActualizarHorario DATETIME,
    TipoActualizacaoHorario INTEGER,
    InterromperPeriodoTrab BOOLEAN
);

CREATE TABLE HorariosPeriodos (
    Horario INTEGER,
    TipoPeriodo INTEGER,
    DiaDeSemana INTEGER,
    DiaInicio INTEGER,
    HoraInicio DATETIME,
    FlexInicio DATETIME,
    ToleranciaInicio DATETIME,
    DiaFim INTEGER,
    HoraFim DATETIME,
    FlexFim DATETIME,
    ToleranciaFim DATETIME,
    MinimoHoras DATETIME,
    MaximoHoras DATETIME,
    Oficina TEXT,
    CodigoFalta INTEGER
);

CREATE TABLE HorariosTiposPeriodos (
    TipoPeriodo INTEGER,
    TipoHoras INTEGER DEFAULT 0,
    Descanso BOOLEAN DEFAULT 0
);

CREATE TABLE HorasEmpregado (
    NumeroEmpregado INTEGER,
    TipoHora INTEGER,
    Data DATETIME,
    DataInicio DATETIME,
    DataFim DATETIME,
    Horas DATETIME,
    HorasOriginal DATETIME,
    HorasNormais DATETIME,
    Minutos INTEGER,
    Dias REAL,
    Sinal INTEGER,
    Ano INTEGER,
    Mes INTEGER,
    Horario INTEGER,
    CodigoFalta INTEGER,
    ConfirmacaoFalta INTEGER,
    CodigoExtra INTEGER,
    JustificacaoExtra INTEGER,
    CodigoSubsidio INTEGER,
    Validado BOOLEAN,
    Importado BOOLEAN,
    kmViaturaPropria REAL,
    UnidadeTempo TEXT,
    OficinaHorario TEXT,
    Emissor INTEGER,
    OrdemTrabalho INTEGER,
    Oficina TEXT,
    RegistadoPor INTEGER,
    RegistadoEm DATETIME
);

CREATE TABLE JustificacaoExtras (
    JustificacaoExtra INTEGER,
    Valor INTEGER,
    Filtro BOOLEAN,
    SaldoAnterior INTEGER
);

CREATE TABLE MesesAberturaFecho (
    Ano INTEGER,
    Mes INTEGER,
    DataInicio DATETIME,
    DataFim DATETIME,
    Situacao INTEGER DEFAULT 0
);

CREATE TABLE Objectos (
    IdObjecto INTEGER,
    TipoObjecto INTEGER,
    Descricao TEXT
);

CREATE TABLE ObjectosDatas (
    IdObjecto INTEGER,
    TipoData INTEGER,
    NumeroEmpregado INTEGER,
    Data DATETIME,
    DiadeSemana INTEGER,
    Descricao TEXT
);

CREATE TABLE ObjectosImagens (
    IdObjecto INTEGER,
    Contador INTEGER,
    TipoImagem INTEGER,
    Memo TEXT,
    Data DATETIME
);

CREATE TABLE Obras (
    Emissor INTEGER,
    OrdemTrabalho INTEGER,
    Oficina TEXT,
    Descricao TEXT,
    TipoObra INTEGER,
    IdRelogio INTEGER,
    DataInicio DATETIME,
    DataFim DATETIME,
    Situacao INTEGER
);

CREATE TABLE Oficinas (
    Oficina TEXT,
    Descricao TEXT
);

CREATE TABLE OpcoesCampos (
    Opcao INTEGER,
    Campo TEXT,
    Descricao TEXT,
    Tipo INTEGER
);

CREATE TABLE OpcoesFiltrosLinhas (
    Filtro INTEGER,
    Contador INTEGER,
    Opcao INTEGER,
    Campo TEXT,
    Condicao INTEGER,
    Conjuncao INTEGER,
    Parenteses1 TEXT,
    Valor TEXT,
    Parenteses2 TEXT,
    ValorAnterior TEXT
);

CREATE TABLE Pessoal (
    NumeroEmpregado INTEGER,
    Nome TEXT,
    IdObjecto INTEGER,
    IdUtilizador TEXT,
    PassWord TEXT,
    NumeroExterno TEXT,
    CentroCusto TEXT,
    Oficina TEXT,
    TipoEmpregado INTEGER,
    CodigoVencimento INTEGER,
    SubAlimentacao INTEGER,
    HoraInicioSubTurno DATETIME,
    Admissao DATETIME,
    Demissao DATETIME,
    Processar BOOLEAN DEFAULT 0
);

CREATE TABLE PessoalCentroCusto (
    NumeroEmpregado INTEGER,
    DataVigor DATETIME,
    CentroCusto TEXT
);

CREATE TABLE PessoalLogin (
    ID INTEGER,
    NumeroEmpregado INTEGER,
    ComputadorOrigem TEXT,
    Data DATETIME DEFAULT (datetime('now','localtime'))
);

CREATE TABLE PessoalObras (
    NumeroEmpregado INTEGER,
    Emissor INTEGER,
    OrdemTrabalho INTEGER,
    Oficina TEXT,
    Fase INTEGER
);

CREATE TABLE PessoalVencimentos (
    NumeroEmpregado INTEGER,
    HoraInicioSubTurno DATETIME
);

CREATE TABLE Picagem (
    ID INTEGER
);

CREATE TABLE PlaneamentoObrasEmissores (
    Emissor INTEGER,
    Identificador TEXT,
    Nome TEXT
);

CREATE TABLE PlaneamentoObrasFases (
    Ligacao INTEGER,
    Emissor INTEGER,
    NumeroObra INTEGER,
    Oficina TEXT,
    NumOrdem INTEGER
);

CREATE TABLE Ponto (
    NumeroEmpregado INTEGER,
    Data DATETIME,
    DataHora DATETIME,
    DataHoraHorario DATETIME,
    Relogio INTEGER,
    Funcao INTEGER,
    Manual INTEGER,
    Anulado INTEGER DEFAULT 0,
    Situacao INTEGER DEFAULT 0,
    StatusEntradaSaida INTEGER DEFAULT 0,
    OrdemEntradaDia INTEGER DEFAULT 0,
    NumeroFicheiro INTEGER,
    RegistadoPor INTEGER,
    RegistadoEm DATETIME
);

-- Ponto is related to Pessoal: a punch of an employee not in Pessoal is refused (the program
-- adds "N/Definido" employees first, or writes the punch to Backup.txt).
CREATE TRIGGER PontoPessoal BEFORE INSERT ON Ponto
WHEN NOT EXISTS (SELECT 1 FROM Pessoal WHERE Pessoal.NumeroEmpregado = NEW.NumeroEmpregado)
BEGIN
    SELECT RAISE(ABORT, 'É necessário um registo relacionado na tabela ''Pessoal''.');
END;

CREATE TABLE PontoObras (
    NumeroEmpregado INTEGER,
    Data DATETIME,
    DataHoraInicio DATETIME,
    DataHoraFim DATETIME,
    DataHoraIniOriginal DATETIME,
    DataHoraFimOriginal DATETIME,
    NumeroHoras DATETIME,
    NumHoras DATETIME,
    Emissor INTEGER,
    OrdemTrabalho INTEGER,
    Oficina TEXT,
    Fase INTEGER DEFAULT 0,
    LigacaoFase INTEGER,
    Funcao INTEGER,
    CodigoExtra INTEGER DEFAULT 0,
    JustificacaoExtra INTEGER,
    Manual INTEGER,
    Exportado BOOLEAN DEFAULT 0
);

CREATE TABLE PontoObrasLinhas (
    NumeroEmpregado INTEGER,
    DataHoraInicio DATETIME,
    Contador INTEGER,
    Data DATETIME,
    Emissor INTEGER,
    OrdemTrabalho INTEGER,
    Oficina TEXT,
    DataHoraIni DATETIME,
    DataHoraFim DATETIME,
    NumeroHoras DATETIME
);

CREATE TABLE Refeicoes (
    Refeicao INTEGER,
    Descricao TEXT,
    TipoRefeicao REAL
);

CREATE TABLE RefeicoesUtente (
    NumeroEmpregado INTEGER,
    Data DATETIME,
    DataHora DATETIME,
    TipoRefeicao REAL,
    Refeicao INTEGER,
    Relogio INTEGER,
    Efectuada BOOLEAN DEFAULT 0,
    Anulada BOOLEAN DEFAULT 0
);

CREATE TABLE SisAplicacoes (
    Aplicacao TEXT,
    Licencas INTEGER
);

-- Read and written by the meals code beside sisConfiguracaoGeral.
CREATE TABLE SisConfiguracao (
    Codigo INTEGER,
    DataProximaRefeicao DATETIME
);

-- One row, Codigo = 1.
CREATE TABLE sisConfiguracaoGeral (
    Codigo INTEGER,
    NomeEmpresa TEXT,
    Aplicacao TEXT,
    DirAplicacao TEXT,
    DataUltimaRecolha DATETIME,
    DataProximaRefeicao DATETIME,
    PeriodicidadeEventos DATETIME,
    FronteiraInicioFimDia DATETIME,
    IntervaloPontosRepetidos DATETIME,
    DiasPonto INTEGER,
    LerNumerosNaoIdentificados INTEGER,
    LerSemFiltrarData INTEGER,
    NumeroCartaoObrasInicio INTEGER,
    NumeroCartaoObrasFim INTEGER,
    RelogiosSoPonto TEXT,
    ActivarPontoObrasLinhas INTEGER,
    ProcessamentoVesperaFeriado BOOLEAN,
    TurnosValidosNosFeriados BOOLEAN,
    ActualizarHorarioEmpregados BOOLEAN,
    FaltaSoPlataformaFixa BOOLEAN,
    ExtraPeriodoDescanso INTEGER,
    ExtraFerias INTEGER,
    ExtraBaixa INTEGER,
    LimiteInferiorTempoExtra DATETIME,
    LimiteSuperiorTempoFalta DATETIME,
    ArredondarFaltasPara DATETIME,
    ArredondarFaltasDepoisDe DATETIME,
    ArredondarExtrasPara DATETIME,
    ArredondarExtrasDepoisDe DATETIME,
    ArredondamentoParcial BOOLEAN,
    ArredondarEntradaSaidaDia BOOLEAN,
    ExportarInicioFimDiaPonto BOOLEAN,
    ContinuacaoAutomaticaObras BOOLEAN,
    AjustarInicioFimObra BOOLEAN,
    ArredondarExtrasObras BOOLEAN,
    ArredondamentoParcialObras BOOLEAN,
    DescontarAlmocoMinimo BOOLEAN,
    LimiteInferiorTempoExtraObras DATETIME,
    ProcessamentoPontoAposProcObras INTEGER
);

CREATE TABLE sisConfiguracaoRelogios (
    TipoRelogio INTEGER,
    Relogio INTEGER,
    Descricao TEXT,
    Modelo TEXT,
    ModeloPush TEXT,
    NumeroSerie TEXT,
    EnderecoIP TEXT,
    Versao INTEGER,
    VersaoFirmware TEXT,
    SincronizarHora INTEGER,
    DataUltimaRecolha DATETIME,
    GrupoHorarioAcesso INTEGER,
    HorariosAcesso TEXT,
    HorariosDesbloqueados TEXT,
    NumeroRelogio TEXT,
    NumeroEmpregado TEXT,
    Data TEXT,
    FormatoData TEXT,
    Hora TEXT,
    Funcao TEXT,
    Emissor TEXT,
    OrdemTrabalho TEXT,
    Oficina TEXT,
    Fase TEXT,
    EmissorSub TEXT,
    OrdemTrabalhoSub TEXT,
    OficinaSub TEXT,
    FaseSub TEXT
);

CREATE TABLE sisConfiguracaoRelogiosParametros (
    TipoRelogio INTEGER,
    Parametro INTEGER,
    Descricao TEXT,
    Valor TEXT,
    ValorOrigem TEXT,
    ValoresValidos TEXT
);

CREATE TABLE sisEventos (
    Contador INTEGER,
    TipoEvento INTEGER,
    NumeroEmpregado INTEGER,
    Data DATETIME,
    EmpregadoIni INTEGER,
    EmpregadoFim INTEGER,
    DataInicio DATETIME,
    DataFim DATETIME,
    Descricao TEXT,
    Parametros TEXT,
    Situacao TEXT,
    Status INTEGER
);

CREATE TABLE sisEventosPessoal (
    Evento INTEGER,
    NumeroEmpregado INTEGER
);

CREATE TABLE sisLogAccoes (
    Contador INTEGER,
    NumeroEmpregado INTEGER,
    Mensagem TEXT
);

CREATE TABLE sisUtilizadoresLogon (
    Aplicacao TEXT,
    NumeroEmpregado INTEGER,
    NomeComputador TEXT,
    DataHora DATETIME,
    Lock INTEGER
);

CREATE TABLE TurnoData (
    Turno INTEGER,
    DataInicio DATETIME,
    DataFim DATETIME,
    Horario INTEGER
);

CREATE TABLE VencimentosHora (
    CodigoVencimento INTEGER,
    Valor REAL
);

-- ---------------------------------------------------------------------------
-- Stored queries the program selects from by name, written from how the code
-- uses their columns. A schedule time "Hora" is the work day plus the
-- period's day offset plus the hour and minute of the period's time, as in the
-- program's own DateAdd("Minute", DatePart("Minute", h), DateAdd("Hour",
-- DatePart("Hour", h), DateAdd("D", dia, dia_de_trabalho))).
-- ---------------------------------------------------------------------------

-- Schedule periods of normal hours (period types with TipoHoras = 0).
CREATE VIEW qryHorariosPeriodos_0 AS
SELECT HorariosPeriodos.Horario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana,
       HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio, HorariosPeriodos.FlexInicio, HorariosPeriodos.ToleranciaInicio,
       HorariosPeriodos.DiaFim, HorariosPeriodos.HoraFim, HorariosPeriodos.FlexFim, HorariosPeriodos.ToleranciaFim,
       HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosPeriodos.Oficina, HorariosPeriodos.CodigoFalta
FROM HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
WHERE HorariosTiposPeriodos.TipoHoras = 0
ORDER BY HorariosPeriodos.Horario, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio;

-- Normal working periods: normal hours that are not a rest period.
CREATE VIEW qryHorariosPeriodosNor AS
SELECT HorariosPeriodos.Horario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana,
       HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio, HorariosPeriodos.FlexInicio, HorariosPeriodos.ToleranciaInicio,
       HorariosPeriodos.DiaFim, HorariosPeriodos.HoraFim, HorariosPeriodos.FlexFim, HorariosPeriodos.ToleranciaFim,
       HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosPeriodos.Oficina, HorariosPeriodos.CodigoFalta
FROM HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
WHERE HorariosTiposPeriodos.TipoHoras = 0 AND HorariosTiposPeriodos.Descanso = 0;

-- Meal periods (period types with TipoHoras = -1).
CREATE VIEW qryHorariosPeriodosRef AS
SELECT HorariosPeriodos.Horario, HorariosPeriodos.TipoPeriodo, HorariosPeriodos.DiaDeSemana,
       HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio, HorariosPeriodos.FlexInicio, HorariosPeriodos.ToleranciaInicio,
       HorariosPeriodos.DiaFim, HorariosPeriodos.HoraFim, HorariosPeriodos.FlexFim, HorariosPeriodos.ToleranciaFim,
       HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras, HorariosPeriodos.Oficina, HorariosPeriodos.CodigoFalta
FROM HorariosTiposPeriodos INNER JOIN HorariosPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
WHERE HorariosTiposPeriodos.TipoHoras = -1
ORDER BY HorariosPeriodos.Horario, HorariosPeriodos.DiaDeSemana, HorariosPeriodos.DiaInicio, HorariosPeriodos.HoraInicio;

-- The schedule of each shift on each processing day.
CREATE VIEW qryTurnoDataHorario AS
SELECT TurnoData.Turno, DiasProcessamento.Dia AS Data, TurnoData.Horario, DiasProcessamento.DiadeSemana
FROM DiasProcessamento, TurnoData
WHERE DiasProcessamento.Dia BETWEEN TurnoData.DataInicio AND TurnoData.DataFim;

-- Number of valid punches per employee and work day.
CREATE VIEW qryPontoRegistosDia AS
SELECT Ponto.NumeroEmpregado, Ponto.Data, Count(Ponto.DataHora) AS NumeroPicagens
FROM Ponto
WHERE Ponto.Anulado = 0 AND Ponto.NumeroEmpregado >= 1
GROUP BY Ponto.NumeroEmpregado, Ponto.Data;

-- The punches as the schedule-update routines read them.
CREATE VIEW qryDadosPonto AS
SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHora, Ponto.DataHoraHorario, Ponto.Manual, Ponto.Funcao, Ponto.Anulado
FROM Ponto;

-- Work days still without a schedule, of employees that have schedules (the
-- SQL Server form of the query DiasProcessamentoEmpregado builds on Access).
CREATE VIEW qryDiasProcEmpregado AS
SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.FronteiraInicioFimDia, DiasProcEmpregado.Inicio AS Data,
       DiasProcEmpregado.DiadeSemana, DiasProcEmpregado.Horario, DiasProcEmpregado.CentroCusto,
       (SELECT Pessoal.CentroCusto FROM Pessoal WHERE Pessoal.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AS CentroCustoActual
FROM DiasProcEmpregado
WHERE DiasProcEmpregado.NumeroEmpregado >= 1
  AND (DiasProcEmpregado.Horario IS NULL OR DiasProcEmpregado.Horario = 0)
  AND DiasProcEmpregado.NumeroEmpregado IN (SELECT HorarioEmpregado.NumeroEmpregado FROM HorarioEmpregado);

-- Scheduled start of each period and the first punch of the day, for
-- schedules updated from the punches (Horarios.IntervaloActualizarHorario).
CREATE VIEW qryPontosEntrada AS
SELECT qryDadosPonto.NumeroEmpregado, Periodos.Data, Min(Periodos.TipoHorario) AS TipoHorario, Min(Periodos.Horario) AS Horario,
       Periodos.Hora AS HorarioEntrada, Min(qryDadosPonto.DataHoraHorario) AS Ponto,
       Min(Periodos.IntervaloActualizarHorario) AS IntervaloActualizarHorario, Min(Periodos.TipoActualizacaoHorario) AS TipoActualizacaoHorario
FROM qryDadosPonto,
     (SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data,
             datetime(date(DiasProcEmpregado.Inicio), ifnull(HorariosPeriodos.DiaInicio, 0) || ' days', '+' || strftime('%H', HorariosPeriodos.HoraInicio) || ' hours', '+' || strftime('%M', HorariosPeriodos.HoraInicio) || ' minutes') AS Hora,
             Horarios.TipoHorario, Horarios.Horario,
             (SELECT Max(H.IntervaloActualizarHorario) FROM Horarios AS H WHERE H.Horario IN
                 (SELECT D.Horario FROM DiasProcEmpregado AS D WHERE D.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) AS IntervaloActualizarHorario,
             (SELECT Max(H.TipoActualizacaoHorario) FROM Horarios AS H WHERE H.Horario IN
                 (SELECT D.Horario FROM DiasProcEmpregado AS D WHERE D.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) AS TipoActualizacaoHorario
      FROM HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, FixaDiasSemana
      WHERE Horarios.Horario = HorariosPeriodos.Horario AND HorariosPeriodos.DiaDeSemana = FixaDiasSemana.Dia
        AND (DiasProcEmpregado.DiadeSemana IN (FixaDiasSemana.Seg, FixaDiasSemana.Ter, FixaDiasSemana.Qua, FixaDiasSemana.Qui, FixaDiasSemana.Sex,
                                               FixaDiasSemana.Sab, FixaDiasSemana.Dom, FixaDiasSemana.Fer, FixaDiasSemana.Vfer)
             OR HorariosPeriodos.DiaDeSemana = 0)
        AND (DiasProcEmpregado.Horario = HorariosPeriodos.Horario OR HorariosPeriodos.Horario = 0)
        AND HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo) AS Periodos
WHERE qryDadosPonto.Anulado = 0 AND qryDadosPonto.NumeroEmpregado = Periodos.NumeroEmpregado AND qryDadosPonto.Data = Periodos.Data
  AND NOT Periodos.IntervaloActualizarHorario IS NULL AND NOT qryDadosPonto.DataHoraHorario IS NULL
GROUP BY qryDadosPonto.NumeroEmpregado, Periodos.Data, Periodos.Hora;

-- Scheduled end of each period and the last punch of the day.
CREATE VIEW qryPontosSaida AS
SELECT qryDadosPonto.NumeroEmpregado, Periodos.Data, Min(Periodos.TipoHorario) AS TipoHorario, Min(Periodos.Horario) AS Horario,
       Periodos.Hora AS HorarioSaida, Max(qryDadosPonto.DataHoraHorario) AS Ponto,
       Min(Periodos.IntervaloActualizarHorario) AS IntervaloActualizarHorario, Min(Periodos.TipoActualizacaoHorario) AS TipoActualizacaoHorario
FROM qryDadosPonto,
     (SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data,
             datetime(date(DiasProcEmpregado.Inicio), ifnull(HorariosPeriodos.DiaFim, 0) || ' days', '+' || strftime('%H', HorariosPeriodos.HoraFim) || ' hours', '+' || strftime('%M', HorariosPeriodos.HoraFim) || ' minutes') AS Hora,
             Horarios.TipoHorario, Horarios.Horario,
             (SELECT Max(H.IntervaloActualizarHorario) FROM Horarios AS H WHERE H.Horario IN
                 (SELECT D.Horario FROM DiasProcEmpregado AS D WHERE D.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) AS IntervaloActualizarHorario,
             (SELECT Max(H.TipoActualizacaoHorario) FROM Horarios AS H WHERE H.Horario IN
                 (SELECT D.Horario FROM DiasProcEmpregado AS D WHERE D.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado)) AS TipoActualizacaoHorario
      FROM HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, FixaDiasSemana
      WHERE Horarios.Horario = HorariosPeriodos.Horario AND HorariosPeriodos.DiaDeSemana = FixaDiasSemana.Dia
        AND (DiasProcEmpregado.DiadeSemana IN (FixaDiasSemana.Seg, FixaDiasSemana.Ter, FixaDiasSemana.Qua, FixaDiasSemana.Qui, FixaDiasSemana.Sex,
                                               FixaDiasSemana.Sab, FixaDiasSemana.Dom, FixaDiasSemana.Fer, FixaDiasSemana.Vfer)
             OR HorariosPeriodos.DiaDeSemana = 0)
        AND (DiasProcEmpregado.Horario = HorariosPeriodos.Horario OR HorariosPeriodos.Horario = 0)
        AND HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo) AS Periodos
WHERE qryDadosPonto.Anulado = 0 AND qryDadosPonto.NumeroEmpregado = Periodos.NumeroEmpregado AND qryDadosPonto.Data = Periodos.Data
  AND NOT Periodos.IntervaloActualizarHorario IS NULL AND NOT qryDadosPonto.DataHoraHorario IS NULL
GROUP BY qryDadosPonto.NumeroEmpregado, Periodos.Data, Periodos.Hora;

-- Start of the meal period of each work day's schedule.
CREATE VIEW qryHorarioEntradaAlmoco AS
SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data,
       datetime(date(DiasProcEmpregado.Inicio), ifnull(qryHorariosPeriodosRef.DiaInicio, 0) || ' days', '+' || strftime('%H', qryHorariosPeriodosRef.HoraInicio) || ' hours', '+' || strftime('%M', qryHorariosPeriodosRef.HoraInicio) || ' minutes') AS Horario,
       Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaInicio AS Tolerancia,
       Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.ToleranciaPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta
FROM (DiasProcEmpregado INNER JOIN qryHorariosPeriodosRef
        ON qryHorariosPeriodosRef.Horario = DiasProcEmpregado.Horario AND qryHorariosPeriodosRef.DiaDeSemana = DiasProcEmpregado.DiadeSemana)
     INNER JOIN Horarios ON Horarios.Horario = DiasProcEmpregado.Horario
WHERE DiasProcEmpregado.NumeroEmpregado > 0;

-- End of the meal period of each work day's schedule.
CREATE VIEW qryHorarioSaidaAlmoco AS
SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data,
       datetime(date(DiasProcEmpregado.Inicio), ifnull(qryHorariosPeriodosRef.DiaFim, 0) || ' days', '+' || strftime('%H', qryHorariosPeriodosRef.HoraFim) || ' hours', '+' || strftime('%M', qryHorariosPeriodosRef.HoraFim) || ' minutes') AS Horario,
       Horarios.TipoHorario, qryHorariosPeriodosRef.MinimoHoras, qryHorariosPeriodosRef.MaximoHoras, qryHorariosPeriodosRef.ToleranciaFim AS Tolerancia,
       Horarios.HoraInicioFimDia, Horarios.InserirPontoPrevisto, Horarios.AnularTempDuranteRefeicao, Horarios.InserirPontosEmFalta
FROM (DiasProcEmpregado INNER JOIN qryHorariosPeriodosRef
        ON qryHorariosPeriodosRef.Horario = DiasProcEmpregado.Horario AND qryHorariosPeriodosRef.DiaDeSemana = DiasProcEmpregado.DiadeSemana)
     INNER JOIN Horarios ON Horarios.Horario = DiasProcEmpregado.Horario
WHERE DiasProcEmpregado.NumeroEmpregado > 0;

-- Last punch (EntradaSaida 1) and first punch (EntradaSaida 0) of each work day,
-- from which the rest between two days is measured.
CREATE VIEW qryDescansoCompensatorio AS
SELECT Ponto.NumeroEmpregado, Ponto.Data, Max(Ponto.DataHoraHorario) AS DataHoraHorario, DiasProcEmpregado.Horario, 1 AS EntradaSaida
FROM Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio)
WHERE Ponto.Anulado = 0
GROUP BY Ponto.NumeroEmpregado, Ponto.Data, DiasProcEmpregado.Horario
UNION
SELECT Ponto.NumeroEmpregado, Ponto.Data, Min(Ponto.DataHoraHorario) AS DataHoraHorario, DiasProcEmpregado.Horario, 0 AS EntradaSaida
FROM Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio)
WHERE Ponto.Anulado = 0
GROUP BY Ponto.NumeroEmpregado, Ponto.Data, DiasProcEmpregado.Horario;

-- Hours with the type of their absence code.
CREATE VIEW qryHorasEmpregado AS
SELECT HorasEmpregado.NumeroEmpregado, HorasEmpregado.TipoHora, HorasEmpregado.Data, HorasEmpregado.DataInicio, HorasEmpregado.DataFim,
       HorasEmpregado.Horas, HorasEmpregado.CodigoFalta, HorasEmpregado.CodigoExtra, HorasEmpregado.JustificacaoExtra,
       HorasEmpregado.RegistadoPor, Faltas.TipoFalta, Faltas.Funcao
FROM HorasEmpregado LEFT JOIN Faltas ON HorasEmpregado.CodigoFalta = Faltas.CodigoFalta;

-- Schedule starts and ends (Tipo 'H') and punches (Tipo 'P', EntSaida 1 for
-- an entry) of the processing days, as ProcessaEmpregados reads them; the
-- Access form of this query is built in Processamento.20.
CREATE VIEW qryProcessamentoPonto AS
SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data,
       datetime(date(DiasProcEmpregado.Inicio), ifnull(HorariosPeriodos.DiaInicio, 0) || ' days', '+' || strftime('%H', HorariosPeriodos.HoraInicio) || ' hours', '+' || strftime('%M', HorariosPeriodos.HoraInicio) || ' minutes') AS Hora, 'H' AS Tipo, 1 AS EntSaida,
       HorariosPeriodos.ToleranciaInicio AS Tolerancia, HorariosPeriodos.FlexInicio AS Flexibilidade, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras,
       HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao,
       Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado,
       HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, Pessoal.HoraInicioSubTurno,
       Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo,
       DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, Pessoal.Admissao, Pessoal.Demissao
FROM HorariosPeriodos, HorariosTiposPeriodos, Horarios, Pessoal, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana
WHERE DiasProcEmpregado.NumeroEmpregado = Pessoal.NumeroEmpregado AND DiasProcessamento.Dia = DiasProcEmpregado.Inicio
  AND Horarios.Horario = HorariosPeriodos.Horario AND HorariosPeriodos.DiaDeSemana = FixaDiasSemana.Dia
  AND (DiasProcEmpregado.DiadeSemana IN (FixaDiasSemana.Seg, FixaDiasSemana.Ter, FixaDiasSemana.Qua, FixaDiasSemana.Qui, FixaDiasSemana.Sex,
                                         FixaDiasSemana.Sab, FixaDiasSemana.Dom, FixaDiasSemana.Fer, FixaDiasSemana.Vfer, FixaDiasSemana.Des)
       OR HorariosPeriodos.DiaDeSemana = 0)
  AND (HorariosPeriodos.Horario IN (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0)
  AND HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
UNION
SELECT DiasProcEmpregado.NumeroEmpregado, DiasProcEmpregado.Inicio AS Data,
       datetime(date(DiasProcEmpregado.Inicio), ifnull(HorariosPeriodos.DiaFim, 0) || ' days', '+' || strftime('%H', HorariosPeriodos.HoraFim) || ' hours', '+' || strftime('%M', HorariosPeriodos.HoraFim) || ' minutes') AS Hora, 'H' AS Tipo, 0 AS EntSaida,
       HorariosPeriodos.ToleranciaFim AS Tolerancia, HorariosPeriodos.FlexFim AS Flexibilidade, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras,
       HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao,
       Horarios.ToleranciaDia, Horarios.HorasSemanais, Horarios.AnularTempDuranteRefeicao, HorariosPeriodos.Oficina AS OficinaHorario, '' AS OficinaEmpregado,
       HorariosPeriodos.CodigoFalta, Horarios.ToleranciaAnularTempos, Horarios.TipoCompensacao, NULL AS HoraInicioSubTurno,
       Horarios.IntervaloActualizarHorario, Horarios.TipoActualizacaoHorario, Horarios.UnidadeTempo,
       DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3, NULL AS Admissao, NULL AS Demissao
FROM HorariosPeriodos, HorariosTiposPeriodos, Horarios, DiasProcEmpregado, DiasProcessamento, FixaDiasSemana
WHERE DiasProcessamento.Dia = DiasProcEmpregado.Inicio
  AND Horarios.Horario = HorariosPeriodos.Horario AND HorariosPeriodos.DiaDeSemana = FixaDiasSemana.Dia
  AND (DiasProcEmpregado.DiadeSemana IN (FixaDiasSemana.Seg, FixaDiasSemana.Ter, FixaDiasSemana.Qua, FixaDiasSemana.Qui, FixaDiasSemana.Sex,
                                         FixaDiasSemana.Sab, FixaDiasSemana.Dom, FixaDiasSemana.Fer, FixaDiasSemana.Vfer, FixaDiasSemana.Des)
       OR HorariosPeriodos.DiaDeSemana = 0)
  AND (HorariosPeriodos.Horario IN (DiasProcEmpregado.Horario, DiasProcEmpregado.Horario2, DiasProcEmpregado.Horario3) OR HorariosPeriodos.Horario = 0)
  AND HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
UNION
SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario AS Hora, 'P' AS Tipo, (Count(p.NumeroEmpregado) % 2) AS EntSaida,
       0 AS Tolerancia, 0 AS Flexibilidade, '1899-12-30 00:00:00' AS MinimoHoras, '1899-12-30 00:00:00' AS MaximoHoras,
       0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, Ponto.Funcao,
       0 AS ToleranciaDia, 0 AS HorasSemanais, 0 AS AnularTempDuranteRefeicao, '' AS OficinaHorario, '' AS OficinaEmpregado,
       NULL AS CodigoFalta, '1899-12-30 00:00:00' AS ToleranciaAnularTempos, 0 AS TipoCompensacao, NULL AS HoraInicioSubTurno,
       NULL AS IntervaloActualizarHorario, NULL AS TipoActualizacaoHorario, NULL AS UnidadeTempo,
       NULL AS Horario2, NULL AS Horario3, NULL AS Admissao, NULL AS Demissao
FROM DiasProcessamento, Ponto, Ponto AS p
WHERE Ponto.NumeroEmpregado >= 1 AND DiasProcessamento.Dia = Ponto.Data AND p.DataHoraHorario <= Ponto.DataHoraHorario AND p.Data = Ponto.Data
  AND p.Anulado = 0 AND p.NumeroEmpregado = Ponto.NumeroEmpregado AND Ponto.Anulado = 0
GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario, Ponto.Funcao, Ponto.Anulado;

-- Schedule starts and ends (Tipo 'H') and job starts and ends (Tipo 'P') of
-- the processing days that have job records, for the jobs processing.
CREATE VIEW qryProcessamentoObras AS
SELECT PontoObras.NumeroEmpregado, PontoObras.Data,
       datetime(date(PontoObras.Data), ifnull(HorariosPeriodos.DiaInicio, 0) || ' days', '+' || strftime('%H', HorariosPeriodos.HoraInicio) || ' hours', '+' || strftime('%M', HorariosPeriodos.HoraInicio) || ' minutes') AS Hora, 'H' AS Tipo, 1 AS EntSaida,
       HorariosPeriodos.ToleranciaInicio AS Tolerancia, HorariosPeriodos.FlexInicio AS Flexibilidade, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras,
       HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao,
       Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao,
       NULL AS CodigoFalta, 0 AS UnidadeTempo
FROM PontoObras
     INNER JOIN DiasProcEmpregado ON DiasProcEmpregado.NumeroEmpregado = PontoObras.NumeroEmpregado AND DiasProcEmpregado.Inicio = PontoObras.Data
     INNER JOIN HorariosPeriodos ON (HorariosPeriodos.Horario = DiasProcEmpregado.Horario OR HorariosPeriodos.Horario = 0)
                                AND HorariosPeriodos.DiaDeSemana = DiasProcEmpregado.DiadeSemana
     INNER JOIN Horarios ON Horarios.Horario = HorariosPeriodos.Horario
     INNER JOIN HorariosTiposPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
WHERE HorariosTiposPeriodos.TipoHoras >= 0 AND DiasProcEmpregado.Inicio IN (SELECT DiasProcessamento.Dia FROM DiasProcessamento)
UNION
SELECT PontoObras.NumeroEmpregado, PontoObras.Data,
       datetime(date(PontoObras.Data), ifnull(HorariosPeriodos.DiaFim, 0) || ' days', '+' || strftime('%H', HorariosPeriodos.HoraFim) || ' hours', '+' || strftime('%M', HorariosPeriodos.HoraFim) || ' minutes') AS Hora, 'H' AS Tipo, 0 AS EntSaida,
       HorariosPeriodos.ToleranciaFim AS Tolerancia, HorariosPeriodos.FlexFim AS Flexibilidade, HorariosPeriodos.MinimoHoras, HorariosPeriodos.MaximoHoras,
       HorariosTiposPeriodos.Descanso, HorariosTiposPeriodos.TipoHoras, Horarios.TipoHorario, Horarios.Horario, Horarios.CodigoExtra, 0 AS Funcao,
       Horarios.AnularTemposExtras, Horarios.TemposExtrasAnterioresA, Horarios.TemposExtrasPosterioresA, Horarios.AnularTempDuranteRefeicao,
       NULL AS CodigoFalta, 0 AS UnidadeTempo
FROM PontoObras
     INNER JOIN DiasProcEmpregado ON DiasProcEmpregado.NumeroEmpregado = PontoObras.NumeroEmpregado AND DiasProcEmpregado.Inicio = PontoObras.Data
     INNER JOIN HorariosPeriodos ON (HorariosPeriodos.Horario = DiasProcEmpregado.Horario OR HorariosPeriodos.Horario = 0)
                                AND HorariosPeriodos.DiaDeSemana = DiasProcEmpregado.DiadeSemana
     INNER JOIN Horarios ON Horarios.Horario = HorariosPeriodos.Horario
     INNER JOIN HorariosTiposPeriodos ON HorariosTiposPeriodos.TipoPeriodo = HorariosPeriodos.TipoPeriodo
WHERE HorariosTiposPeriodos.TipoHoras >= 0 AND DiasProcEmpregado.Inicio IN (SELECT DiasProcessamento.Dia FROM DiasProcessamento)
UNION
SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraInicio AS Hora, 'P' AS Tipo, 1 AS EntSaida,
       0 AS Tolerancia, 0 AS Flexibilidade, '1899-12-30 00:00:00' AS MinimoHoras, '1899-12-30 00:00:00' AS MaximoHoras,
       0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, PontoObras.Funcao,
       0 AS AnularTemposExtras, 0 AS TemposExtrasAnterioresA, 0 AS TemposExtrasPosterioresA, 0 AS AnularTempDuranteRefeicao,
       NULL AS CodigoFalta, 0 AS UnidadeTempo
FROM PontoObras
WHERE PontoObras.CodigoExtra = 0 AND PontoObras.Data IN (SELECT DiasProcessamento.Dia FROM DiasProcessamento)
UNION
SELECT PontoObras.NumeroEmpregado, PontoObras.Data, PontoObras.DataHoraFim AS Hora, 'P' AS Tipo, 0 AS EntSaida,
       0 AS Tolerancia, 0 AS Flexibilidade, '1899-12-30 00:00:00' AS MinimoHoras, '1899-12-30 00:00:00' AS MaximoHoras,
       0 AS Descanso, 0 AS TipoHoras, 0 AS TipoHorario, 0 AS Horario, 0 AS CodigoExtra, PontoObras.Funcao,
       0 AS AnularTemposExtras, 0 AS TemposExtrasAnterioresA, 0 AS TemposExtrasPosterioresA, 0 AS AnularTempDuranteRefeicao,
       NULL AS CodigoFalta, 0 AS UnidadeTempo
FROM PontoObras
WHERE PontoObras.CodigoExtra = 0 AND PontoObras.Data IN (SELECT DiasProcessamento.Dia FROM DiasProcessamento);

-- First punch of each day with the last job record of the day before (the job
-- that may go on at that punch).
CREATE VIEW qryProcessarPontoObrasDiaAnterior AS
SELECT Dias.NumeroEmpregado, Dias.Data, Dias.DataHoraPonto, Dias.DataHoraObra,
       PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, Dias.ExportarInicioFimDiaPonto
FROM (SELECT Ponto.NumeroEmpregado, Ponto.Data, Min(Ponto.DataHoraHorario) AS DataHoraPonto,
             (SELECT Max(PO.DataHoraInicio) FROM PontoObras AS PO
              WHERE PO.NumeroEmpregado = Ponto.NumeroEmpregado AND PO.Data = datetime(date(Ponto.Data, '-1 day'))) AS DataHoraObra,
             Horarios.ExportarInicioFimDiaPonto
      FROM (Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio))
           INNER JOIN Horarios ON Horarios.Horario = DiasProcEmpregado.Horario
      WHERE Ponto.Anulado = 0 AND NOT Ponto.DataHoraHorario IS NULL
      GROUP BY Ponto.NumeroEmpregado, Ponto.Data, Horarios.ExportarInicioFimDiaPonto) AS Dias
     LEFT JOIN PontoObras ON PontoObras.NumeroEmpregado = Dias.NumeroEmpregado AND PontoObras.DataHoraInicio = Dias.DataHoraObra;

-- Each punch with the first job start of its day.
CREATE VIEW qryProcessarPontoObrasIniDia AS
SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario AS DataHoraPonto,
       (SELECT Min(PontoObras.DataHoraInicio) FROM PontoObras
        WHERE PontoObras.NumeroEmpregado = Ponto.NumeroEmpregado AND PontoObras.Data = Ponto.Data) AS ObraInicio,
       Horarios.ExportarInicioFimDiaPonto
FROM (Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio))
     INNER JOIN Horarios ON Horarios.Horario = DiasProcEmpregado.Horario
WHERE Ponto.Anulado = 0 AND NOT Ponto.DataHoraHorario IS NULL;

-- Each punch with the last job end of its day.
CREATE VIEW qryProcessarPontoObrasFimDia AS
SELECT Ponto.NumeroEmpregado, Ponto.Data, Ponto.DataHoraHorario AS DataHoraPonto,
       (SELECT Max(PontoObras.DataHoraFim) FROM PontoObras
        WHERE PontoObras.NumeroEmpregado = Ponto.NumeroEmpregado AND PontoObras.Data = Ponto.Data) AS ObraFim,
       Horarios.ExportarInicioFimDiaPonto
FROM (Ponto INNER JOIN DiasProcEmpregado ON (Ponto.NumeroEmpregado = DiasProcEmpregado.NumeroEmpregado) AND (Ponto.Data = DiasProcEmpregado.Inicio))
     INNER JOIN Horarios ON Horarios.Horario = DiasProcEmpregado.Horario
WHERE Ponto.Anulado = 0 AND NOT Ponto.DataHoraHorario IS NULL;

-- Visitors: employees whose type of employee is a visitor.
CREATE VIEW qryRefeicoesPessoalVisitante AS
SELECT Pessoal.NumeroEmpregado, Pessoal.Nome
FROM Pessoal INNER JOIN FixaTipoEmpregados ON FixaTipoEmpregados.TipoEmpregado = Pessoal.TipoEmpregado
WHERE FixaTipoEmpregados.Visitante <> 0;
