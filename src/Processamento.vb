' Declares the shared state of the Processamento module: arrays of extras records, four integer
' tables of the same shape, and private working values and settings such as times, counters, codes
' and flags. As module members, each field exists once per process. The private ones are visible
' in every file of this partial module, so whatever one procedure stores is what later procedures
' read.
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlDataReader
Imports System.Security
Imports System.Data.Odbc
Imports System.Windows
Imports System.Reflection
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports system.drawing.Printing

Partial Module Processamento

    ''' <summary>
    ''' Bound 1 gives two default recArrExtras elements, indices 0 and 1.
    ''' </summary>
    Public ArrExtras() As recArrExtras = New recArrExtras(1) {}
    ''' <summary>
    ''' No bounds are given, so it stays Nothing until some code allocates it.
    ''' </summary>
    Public ArrExtras2() As recArrExtras2

    ''' <summary>
    ''' Bounds 20 and 10 give 21 by 11 zeroed integers; the next three tables share this shape.
    ''' </summary>
    Public intTotaldiaFaltas(20, 10) As Integer
    Public intTotaldiaextras(20, 10) As Integer
    Public intTotaldiaEfectivo(20, 10) As Integer
    Public intArrTempoAlmoco(20, 10) As Integer

    Private indiceFaltas As Integer
    Private indiceEfectivo As Integer
    Private indiceExtras As Integer

    Private dtDataHoraInicioHorario As DateTime
    Private dtDataHoraFimHorario As DateTime
    Private dtMinimoHorasDia As DateTime

    Private NumPicagensDia As Integer
    Private TimeIni As DateTime
    Private TimeFim As DateTime
    Private CodNormalNoturno As Integer
    Private varNumeroEmpregado As Long

    Private TipoCodigoFalta As Integer
    Private FaltaPausaPaga As Integer
    Private FaltaPausaNaoPaga As Integer
    Private LancheSoComFuncao As Boolean
    Private intFuncaoLanche As Integer
    Private UltimoPontoSaida As DateTime

    Private blntemFaltaJustificada As Boolean
    Private dtArredondarExtrasPara As DateTime
    Private dtArredondarExtrasDepoisDe As DateTime
    Private blnArredondarEntradaSaidaDia As Boolean
    Private blnArredondarInicioFimExtras As Boolean

    Private blnAnularTempoDuranteRefeicao As Boolean
    Private dtToleranciaAnularTempos As DateTime
    Private blnAnularTemposExtras As Boolean
    Private blnAnularTemposExtrasSaldo As Boolean
    Private dtTemposExtrasAnterioresA As DateTime
    Private dtTemposExtrasPosterioresA As DateTime

End Module
