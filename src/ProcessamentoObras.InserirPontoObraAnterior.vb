' Copies an employee's earlier PontoObras record onto a later clock punch. Punch rows come from
' qryProcessarPontoObrasDiaAnterior, sorted by employee and then by punch time. For each row that
' has a DataHoraObra, the loop reads the PontoObras record that started at that time. When its
' tests pass, it calls InserirNovoRegistoObra to add a record with the same Emissor,
' OrdemTrabalho, Oficina and Fase, starting at the punch. The employee number, last start,
' OrdemTrabalho and last processed day carry from one row to the next, so the first query's sort
' order matters.
Imports System.Data.Odbc
Imports System.Device.Location
Imports WelnoLia.LordaVex.DAL.OLEDB
Imports WelnoLia.LordaVex

Module ProcessamentoObras


  ''' <summary>
  ''' The employee and date bounds are inclusive. The function returns True once every row has been
  ''' visited. After an error the handler runs and the function reaches End Function with no Return,
  ''' so the caller gets False, the Boolean default. Any records inserted before the error remain.
  ''' </summary>
  Public Function InserirPontoObraAnterior(lngNumeroEmpregadoIni As Long,
                                         lngNumeroEmpregadoFim As Long,
                                         dtDataIni As Date, dtDataFim As Date,
                                         IntervaloPontosRepetidos As Date) As Boolean

    Dim objDstDadosPonto As New DataTable
    Dim objDstDadosPontoObras As New DataTable
    Dim objDstDadosPontoObrasIntervalos As New DataTable

    ' One failure stops the whole run rather than skipping the row, for example CInt on a null
    ' Emissor or a query that fails.
    On Error GoTo TrataErro

    Dim intEmissor As Integer
    Dim strOficina As String
    Dim intFase As Integer
    Dim lngNumeroEmpregado As Long
    ' This starts at the Date default, which the test before the previous-day lookup reads as no
    ' day recorded yet.
    Dim dtUltimaDataPontoProcessada As Date
    Dim dtDataUltimaObra As Date
    Dim lngOrdemTrabalho As Long

    Dim strCMDText As String
    Dim strCMDTextPontoObras As String


      Dim strCMDTEXTPonto As String
      ' Data is compared as yyyy-MM-dd text. The ORDER BY keeps each employee's punches together
      ' and in time order, and the values carried between iterations depend on that.
      strCMDTEXTPonto = "SELECT qryProcessarPontoObrasDiaAnterior.NumeroEmpregado, qryProcessarPontoObrasDiaAnterior.DataHoraPonto, qryProcessarPontoObrasDiaAnterior.Emissor, qryProcessarPontoObrasDiaAnterior.OrdemTrabalho, qryProcessarPontoObrasDiaAnterior.Oficina, qryProcessarPontoObrasDiaAnterior.Fase, qryProcessarPontoObrasDiaAnterior.DataHoraObra " &
                        "FROM qryProcessarPontoObrasDiaAnterior " &
                        "WHERE qryProcessarPontoObrasDiaAnterior.ExportarInicioFimDiaPonto<>0 " &
                        "And qryProcessarPontoObrasDiaAnterior.NumeroEmpregado >= " & lngNumeroEmpregadoIni & " " &
                        "And qryProcessarPontoObrasDiaAnterior.NumeroEmpregado <= " & lngNumeroEmpregadoFim & " " &
                        "And qryProcessarPontoObrasDiaAnterior.Data >= '" & Format$(dtDataIni, "yyyy-MM-dd") & "' " &
                        "And qryProcessarPontoObrasDiaAnterior.Data <= '" & Format$(dtDataFim, "yyyy-MM-dd") & "' " &
                        "ORDER BY qryProcessarPontoObrasDiaAnterior.NumeroEmpregado, qryProcessarPontoObrasDiaAnterior.DataHoraPonto"

      objDstDadosPonto = LigacaoFastOLEDB.FastExecReader(strCMDTEXTPonto)

    For c As Integer = 0 To objDstDadosPonto.Rows.Count - 1
      ' A row with a null DataHoraObra skips the lookup and reuses the employee, start and
      ' OrdemTrabalho left by an earlier row. The employee test below limits this reuse to rows of
      ' the same employee.
      If Not IsDBNull(objDstDadosPonto.Rows(c)!DataHoraObra) Then
        lngNumeroEmpregado = CLng(objDstDadosPonto.Rows(c)!NumeroEmpregado)
        dtDataUltimaObra = CDate(objDstDadosPonto.Rows(c)!DataHoraObra)

          ' The start is written to the minute, so this finds the record whose DataHoraInicio
          ' matches that minute. Only the first returned row is used.
          strCMDTextPontoObras = "SELECT PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase " &
                                "FROM PontoObras " &
                                "WHERE PontoObras.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " &
                                "And PontoObras.DataHoraInicio = '" & Format$(dtDataUltimaObra, "yyyy-MM-dd HH:mm") & "'"

          objDstDadosPontoObras = LigacaoFastOLEDB.FastExecReader(strCMDTextPontoObras)
          If objDstDadosPontoObras.Rows.Count <> 0 Then
            intEmissor = CInt(objDstDadosPontoObras.Rows(0)!Emissor)
            lngOrdemTrabalho = CLng(objDstDadosPontoObras.Rows(0)!OrdemTrabalho)
            strOficina = objDstDadosPontoObras.Rows(0)!Oficina & ""
            ' A null Fase leaves intFase holding the value from an earlier row. A null Oficina
            ' reads as "".
            If Not IsDBNull(objDstDadosPontoObras.Rows(0)!Fase) Then
              intFase = CInt(objDstDadosPontoObras.Rows(0)!Fase)
            End If

          Else
            ' Zero means no record was found, so the test below skips this row and any following
            ' null-DataHoraObra rows.
            lngOrdemTrabalho = 0
          End If
          objDstDadosPontoObras.Clear()
        End If

        ' Work proceeds only when a record was found and the carried employee equals this row's
        ' employee. Because this uses And, all three parts are evaluated.
        If lngNumeroEmpregado > 0 And lngNumeroEmpregado = objDstDadosPonto.Rows(c)!NumeroEmpregado And Not lngOrdemTrabalho = 0 Then
          ' Both values are reduced to the day by formatting them and converting them back, so
          ' only calendar days reach DataConsecutiva. When it returns False, or the punch time is
          ' null, the other branch runs.
          If Not IsDBNull(objDstDadosPonto.Rows(c)!DataHoraPonto) AndAlso DataConsecutiva(CDate(Format$(dtDataUltimaObra, "yyyy-MM-dd")), CDate(Format$(objDstDadosPonto.Rows(c)!DataHoraPonto, "yyyy-MM-dd"))) Then
            If Not IsDBNull(objDstDadosPonto.Rows(c)!DataHoraPonto) Then
              'Verificar se já estão lançadas obras a partir da hora do Ponto
              strCMDText = "SELECT PontoObras.NumeroEmpregado, PontoObras.DataHoraInicio " &
                                     "FROM PontoObras " &
                                     "WHERE PontoObras.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " &
                                     "AND PontoObras.DataHoraInicio >= '" & Format$(objDstDadosPonto.Rows(c)!DataHoraPonto, "yyyy-MM-dd HH:mm") & "' " &
                                     "AND PontoObras.DataHoraInicio <= '" & Format$(DateAdd(DateInterval.Minute, 10, CDate(objDstDadosPonto.Rows(c)!DataHoraPonto)), "yyyy-MM-dd HH:mm") & "'"
              ' This looks for a record that already starts within ten minutes after the punch.
              ' For a punch at 07:58 it checks 07:58 through 08:08, and any hit means nothing is
              ' inserted.
              objDstDadosPontoObrasIntervalos = LigacaoFastOLEDB.FastExecReader(strCMDText)
              If objDstDadosPontoObrasIntervalos.Rows.Count = 0 Then
                objDstDadosPontoObrasIntervalos.Clear()
                strCMDText = "SELECT PontoObras.NumeroEmpregado, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.DataHoraInicio, PontoObras.DataHoraIniOriginal, PontoObras.DataHoraFimOriginal, PontoObras.NumHoras " &
                                       "FROM PontoObras " &
                                       "WHERE PontoObras.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " &
                                       "AND PontoObras.DataHoraInicio = '" & Format$(dtDataUltimaObra, "yyyy-MM-dd HH:mm") & "'"

                ' The last record is read again in full, and the copy takes its fields from this
                ' row rather than from the values cached above.
                objDstDadosPontoObrasIntervalos = LigacaoFastOLEDB.FastExecReader(strCMDText)
                If objDstDadosPontoObrasIntervalos.Rows.Count <> 0 Then
                    ' The copy takes a null Oficina as "" (none) and a null Fase as 0.
                    If InserirNovoRegistoObra(CInt(objDstDadosPontoObrasIntervalos.Rows(0)!Emissor), CLng(objDstDadosPontoObrasIntervalos.Rows(0)!OrdemTrabalho), objDstDadosPontoObrasIntervalos.Rows(0)!Oficina & "", CInt(Val(objDstDadosPontoObrasIntervalos.Rows(0)!Fase & "")),
                                                                   lngNumeroEmpregado, CDate(objDstDadosPonto.Rows(c)!DataHoraPonto), CDate(objDstDadosPonto.Rows(c)!DataHoraPonto), Nothing, 0, 0, CDate(objDstDadosPonto.Rows(c)!DataHoraPonto), Nothing) Then
                    End If

                  ' The reference start moves to the punch, so the next row of the same employee
                  ' is judged against this punch's day. This step runs even if the insert returned
                  ' False.
                  dtDataUltimaObra = CDate(objDstDadosPonto.Rows(c)!DataHoraPonto)
                End If
              End If
              objDstDadosPontoObrasIntervalos.Clear()
            End If
          Else
            'Se existir hora do ponto vai usar novas regras definidas a 17/04/2012 para lancar as obras a hora do ponto
            If Not IsDBNull(objDstDadosPonto.Rows(c)!DataHoraPonto) Then
              ' This branch acts only on punches earlier than the last record's start, and only
              ' when no record already starts at the punch minute.
              If objDstDadosPonto.Rows(c)!DataHoraPonto < dtDataUltimaObra Then
                'Lançar as obras a hora do ponto
                strCMDText = "SELECT PontoObras.NumeroEmpregado, PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.DataHoraInicio " &
                                       "FROM PontoObras " &
                                       "WHERE PontoObras.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " &
                                       "AND PontoObras.DataHoraInicio = '" & Format$(objDstDadosPonto.Rows(c)!DataHoraPonto, "yyyy-MM-dd HH:mm") & "'"
                objDstDadosPontoObrasIntervalos = LigacaoFastOLEDB.FastExecReader(strCMDText)
                ' Nothing for a Date is the minimum date, so this also requires that an earlier
                ' iteration has recorded a processed day.
                If objDstDadosPontoObrasIntervalos.Rows.Count = 0 And Not dtUltimaDataPontoProcessada = Nothing Then
                  objDstDadosPontoObrasIntervalos.Clear()

                  ' Newest first, so row 0 is that employee's latest record on the last processed
                  ' day.
                  strCMDTextPontoObras = "SELECT PontoObras.Emissor, PontoObras.OrdemTrabalho, PontoObras.Oficina, PontoObras.Fase, PontoObras.DataHoraInicio " &
                                               "FROM PontoObras " &
                                               "WHERE PontoObras.NumeroEmpregado = " & Str$(lngNumeroEmpregado) & " " &
                                               "And PontoObras.Data = '" & Format$(dtUltimaDataPontoProcessada, "yyyy-MM-dd") & "' " &
                                               "ORDER BY PontoObras.DataHoraInicio DESC"

                  objDstDadosPontoObrasIntervalos = LigacaoFastOLEDB.FastExecReader(strCMDTextPontoObras)
                  If objDstDadosPontoObrasIntervalos.Rows.Count <> 0 Then
                    ' Zero-padded year-month-day text sorts in date order, so the copy is made
                    ' only when the punch falls on a later day.
                    If Format$(dtUltimaDataPontoProcessada, "yyyy-MM-dd") < Format$(objDstDadosPonto.Rows(c)!DataHoraPonto, "yyyy-MM-dd") Then
                      If InserirNovoRegistoObra(CInt(objDstDadosPontoObrasIntervalos.Rows(0)!Emissor), CLng(objDstDadosPontoObrasIntervalos.Rows(0)!OrdemTrabalho), objDstDadosPontoObrasIntervalos.Rows(0)!Oficina & "", CInt(Val(objDstDadosPontoObrasIntervalos.Rows(0)!Fase & "")),
                                                                   lngNumeroEmpregado, CDate(objDstDadosPonto.Rows(c)!DataHoraPonto), CDate(objDstDadosPonto.Rows(c)!DataHoraPonto), Nothing, 0, 0, CDate(objDstDadosPonto.Rows(c)!DataHoraPonto), Nothing) Then
                      End If
                    End If
                  End If
                  objDstDadosPontoObrasIntervalos.Clear()
                  If dtDataUltimaObra < objDstDadosPonto.Rows(c)!DataHoraPonto Then
                    dtDataUltimaObra = CDate(objDstDadosPonto.Rows(c)!DataHoraPonto)
                  End If
                Else
                  objDstDadosPontoObrasIntervalos.Clear()
                End If
              End If
            End If
          End If

        End If

        'Dados despois de processado
        If Not IsDBNull(objDstDadosPonto.Rows(c)!DataHoraObra) Then
          ' Stores the day of this row's record start, at midnight, for the previous-day lookup in
          ' later rows.
          If Not dtUltimaDataPontoProcessada = CDate(Format$(objDstDadosPonto.Rows(c)!DataHoraObra, "yyyy-MM-dd")) Then
            dtUltimaDataPontoProcessada = CDate(Format$(objDstDadosPonto.Rows(c)!DataHoraObra, "yyyy-MM-dd"))
          End If
        End If
      Next

      Return True

TrataErro:
      ' With MsgOk at 0, the time, the function name and the error text go through GravaLinha to
      ' ErrosWS.txt in the application directory. Otherwise the error appears in a message box.
      If Principal.MsgOk = 0 Then
        GravaLinha(Principal.DirectoriaAplicacao + "\ErrosWS.txt", Now & " InserirPontoObraAnterior() " & Err.Description)
      Else
        MsgBox(Err.Description)
      End If

  End Function
End Module
