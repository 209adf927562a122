' Works through the queue of XML generation requests held in the EnviosPendientes table.
' ComprobarEnviosPendientes claims the waiting rows by stamping them with this machine's name,
' reads the claimed rows back and passes each one to the ALVIREN XML generator or the
' classification generator, chosen by its Siglas. After a row whose generation fails, the database
' connection is closed and reopened before the next row. At the end, every row still claimed by
' this machine is marked as transferred and given a timestamp.
Imports System.Data.Odbc

Module Mdl_X64_X32
    ''' <summary>
    ''' Module-wide field, but a new instance is created for each CGF or CSF row and set to Nothing
    ''' right after its call, so no state carries from one row to the next.
    ''' </summary>
    Dim GeneradorClf As OE_DLL_CLASIFICACIONES_64.OE_DLL_CLASIFICACIONES_64
    ''' <summary>
    ''' Module-wide field. A new instance is created for each XML row and released after the call.
    ''' </summary>
    Dim GeneradorXml As ALVIREN.ALVIREN


    ''' <summary>
    ''' Moves rows through the Enviado states 0 or 3, then 100 (claimed), then 1 (transferred).
    ''' While a row is claimed, FechaEnviado holds the uppercased machine name rather than a date.
    ''' Each machine therefore selects and finishes only the rows carrying its own name.
    ''' </summary>
    Public Sub ComprobarEnviosPendientes()
        Dim iRet As Integer
        Dim bErr As Boolean
        Dim cmd As OdbcCommand
        Dim dt As DataTable
        Dim adapter As OdbcDataAdapter
        Dim Id_Acb As Integer
        Dim sSql As String
        Dim sFechaActualizacion As String
        Dim sMsg As String
        Dim sParametros As String
        Dim sComando As String
        Dim sQueryString As String
        Dim sownName As String
        Dim Siglas As String


        sFechaActualizacion = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
        ' The name is cut to 30 characters and uppercased wherever it is used, so the claim marker
        ' matches in every query. For example, a 21-character name such as "servidorxml-principal"
        ' is kept whole as "SERVIDORXML-PRINCIPAL".
        sownName = Mid(Leer_Nombre_Maquina(), 1, 30)

        ' Claims every waiting row in a single statement. The returned count is later compared
        ' with the rows actually read back.
        sSql = "UPDATE  EnviosPendientes  SET Enviado = 100, FechaEnviado = ? WHERE Enviado = 0 OR Enviado = 3"
        cmd = New OdbcCommand(sSql, odbcMySQL)
        cmd.Parameters.AddWithValue("?", UCase(sownName))
        Try
            ' If the claim throws, iRet is set to -1 and the method returns below without touching
            ' any row.
            iRet = cmd.ExecuteNonQuery()
        Catch err As Exception
            WriteLog("ComprobarEnviosPendientes, " & err.ToString)
            iRet = -1
        End Try
        cmd = Nothing

        WriteLog("ComprobarEnviosPendientes. Peticiones de generar archivos XML =  " & Trim(iRet))
        If (iRet < 0) Then
            Return
        End If

        ' Newest requests are generated first. Rows that an earlier run left at 100 under this
        ' same name are picked up here too.
        sSql = "SELECT * FROM EnviosPendientes WHERE Enviado = 100 AND FechaEnviado = ? ORDER BY FechaPeticion DESC"
        dt = New DataTable
        Try
            adapter = New OdbcDataAdapter(sSql, odbcMySQL)
            adapter.SelectCommand.Parameters.AddWithValue("?", UCase(sownName))
            adapter.Fill(dt)
            adapter.Dispose()
        Catch err As Exception
            WriteLog("ComprobarEnviosPendientes, SQL sentence: " & sSql & ". ERR: " & err.ToString)
            If adapter IsNot Nothing Then
                adapter.SelectCommand.Dispose()
                adapter.Dispose()
            End If
            Return
        End Try
        adapter = Nothing
        ' With nothing claimed there is nothing to generate or mark, so the final update is
        ' skipped.
        If (dt.Rows.Count = 0) Then
            Return
        End If


        bErr = False

        If (dt.Rows.Count > 0) Then
            ' The select can return more rows than this run's update changed, because it also
            ' finds rows left at 100 by an earlier run. In that case the loop follows the rows
            ' actually read.
            If (iRet <> dt.Rows.Count) Then
                WriteLog("ComprobarEnviosPendientes. Incongruencia, iRet =  =  " & Trim(iRet) & ", dt.rows.count = " & Trim(dt.Rows.Count))
                iRet = dt.Rows.Count
            End If
            Dim i As Integer = 0
            ' VB evaluates the loop bound once, so the generator calls that later overwrite iRet
            ' do not change how many rows are processed.
            For i = 0 To iRet - 1
                Id_Acb = dt.Rows(i)("idCompe")
                Siglas = dt.Rows(i)("Siglas")


                sMsg = ""
                Try
                    WriteLog("ComprobarEnviosPendientes, Generar: siglas = " & Trim(Siglas) & ", idCompe = " & Trim(Id_Acb))
                    sComando = Siglas
                    ' A Siglas value matching no case generates nothing and logs no error. The row
                    ' is still moved to Enviado = 1 by the final update.
                    Select Case sComando
                        Case "CNC", "CAL", "CND", "QUC", "CMP", "AGE", "PRF"
                            ' For idCompe 42 this gives "COM=42".
                            sQueryString = "COM=" & Trim(Id_Acb)
                            GeneradorXml = New ALVIREN.ALVIREN
                            Try
                                GeneradorXml = New ALVIREN.ALVIREN
                                iRet = GeneradorXml.Generar_Xml(odbcMySQL,
                                                                Siglas,
                                                                "c:",
                                                                "c:",
                                                                "\Drasara\Flash\",
                                                                Unidad_Online,
                                                                DirectorioOnline,
                                                                sQueryString,
                                                                sMsg)

                                ' A non-zero return counts as a failure. sMsg carries the
                                ' generator's own message into the log. Setting bErr causes a
                                ' reconnect after this row.
                                If iRet <> 0 Then
                                    sParametros = "Parametros de la llamada:  UnidadServidor = c:, Unidad_Almacen = c:, DirectorioAlmacen = \Drasara\Flash\" _
                                         & ", Unidad_Online = " & Unidad_Online & ", DirectorioOnline = " & DirectorioOnline
                                    sParametros = sParametros & ", parametros = " & sQueryString
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", err:" & sMsg)
                                    bErr = True
                                End If
                            Catch err As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", err:" & err.ToString)
                                bErr = True
                            End Try
                            GeneradorXml = Nothing

                        Case "CGF", "CSF"
                            sQueryString = ""
                            ' For idCompe 42 the finished string is
                            ' "COM=42&FAS=0&JORINI=0&JORFIN=0&XMLCODUNICO=0&XML=1&CLFFIN=0".
                            sQueryString = "COM=" & Trim(Id_Acb)
                            sQueryString = sQueryString & "&FAS=0"
                            sQueryString = sQueryString & "&JORINI=0"
                            sQueryString = sQueryString & "&JORFIN=0"
                            sQueryString = sQueryString & "&XMLCODUNICO=0"
                            sQueryString = sQueryString & "&XML=1"
                            sQueryString = sQueryString & "&CLFFIN=0"
                            sMsg = ""
                            GeneradorClf = New OE_DLL_CLASIFICACIONES_64.OE_DLL_CLASIFICACIONES_64
                            Try
                                iRet = GeneradorClf.Generar_Clasificacion(odbcMySQL,
                                                                "c:",
                                                                "c:",
                                                                "\Drasara\Flash\",
                                                                Unidad_Online,
                                                                DirectorioOnline,
                                                                sQueryString,
                                                                sMsg)

                                If iRet <> 0 Then
                                    sParametros = "Parametros de la llamada:  UnidadServidor = c:, Unidad_Almacen = c:, DirectorioAlmacen = \Drasara\Flash\" _
                                         & ", Unidad_Online = " & Unidad_Online & ", DirectorioOnline = " & DirectorioOnline
                                    sParametros = sParametros & ", parametros = " & sQueryString

                                    WriteLog("ComprobarEnviosPendientes, Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", err:" & sMsg)
                                    bErr = True
                                End If
                            Catch err As Exception
                                WriteLog("ComprobarEnviosPendientes,Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", err:" & err.ToString)
                                bErr = True
                            End Try
                            GeneradorClf = Nothing

                        Case "CRF" 'ara crida a MySQL
                            sQueryString = ""
                            ' For idCompe 42 this builds "COM=42&FAS=0&JOR=0". The call then goes
                            ' to the same XML generator as the first case group.
                            sQueryString = "COM=" & Trim(Id_Acb)
                            sQueryString = sQueryString & "&FAS=0"
                            sQueryString = sQueryString & "&JOR=0"
                            sMsg = ""
                            GeneradorXml = New ALVIREN.ALVIREN
                            Try
                                GeneradorXml = New ALVIREN.ALVIREN
                                iRet = GeneradorXml.Generar_Xml(odbcMySQL,
                                                                Siglas,
                                                                "c:",
                                                                "c:",
                                                                "\Drasara\Flash\",
                                                                Unidad_Online,
                                                                DirectorioOnline,
                                                                sQueryString,
                                                                sMsg)

                                If iRet <> 0 Then
                                    sParametros = "Parametros de la llamada:  UnidadServidor = c:, Unidad_Almacen = c:, DirectorioAlmacen = \Drasara\Flash\" _
                                         & ", Unidad_Online = " & Unidad_Online & ", DirectorioOnline = " & DirectorioOnline
                                    sParametros = sParametros & ", parametros = " & sQueryString
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", err:" & sMsg)
                                    bErr = True
                                End If
                            Catch err As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", err:" & err.ToString)
                                bErr = True
                            End Try
                            GeneradorXml = Nothing

                    End Select

                Catch err As Exception
                    ' Catches anything thrown inside the Select outside the inner Try blocks, so
                    ' one bad row does not stop the loop.
                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(Id_Acb) & ", dentro del For.  err:" & err.ToString)
                    bErr = True
                End Try


                ' A failed row triggers a close and reopen of the connection in "W" mode before
                ' the next row is handled.
                If bErr Then
                    'cerramos la base de datos MySql
                    CerrarBBDD()
                    'abrimos la basse de datos MySql
                    If Not AbrirBBDD("W", bX64) Then
                        ' Leaving here keeps this run's rows at Enviado = 100 under this machine's
                        ' name; they are read again on a later run.
                        Exit Sub
                    End If
                    ' Cleared so that the next row reconnects only if it fails itself.
                    bErr = False

                End If
            Next
        End If
        dt = Nothing

        ' The connection is always closed and reopened before the final update, whether or not any
        ' row failed. If reopening fails, the claimed rows stay at 100 and are read again on a
        ' later run.
        CerrarBBDD()

        If AbrirBBDD("W", bX64) Then
            'Despres d'haver comprobat i haver deixat en estat XML les dades assenyalades en la taula EnviosPendientes amb Enviado = 100
            'posem a transferit (Enviado = 1) la dades
            sSql = "UPDATE  EnviosPendientes  SET Enviado = 1, FechaEnviado = ? WHERE Enviado = 100 AND FechaEnviado = ?"
            cmd = New OdbcCommand(sSql, odbcMySQL)
            ' ODBC "?" markers are positional, so the order of these calls matters: the first
            ' value goes into SET and the second into WHERE. The new FechaEnviado is the timestamp
            ' followed by the first 10 characters of the name. For example,
            ' "SERVIDORXML-PRINCIPAL" adds "SERVIDORXM". Rows whose generation failed are marked 1
            ' as well.
            cmd.Parameters.AddWithValue("?", GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z") + Mid(UCase(sownName), 1, 10))
            cmd.Parameters.AddWithValue("?", UCase(sownName))

            Try
                ' A failure here is only logged. The rows keep Enviado = 100 under this machine's
                ' name, so a later run's select finds them again.
                cmd.ExecuteNonQuery()
            Catch err As Exception
                WriteLog("ComprobarEnviosPendientes, Sql sentence: " & sSql & ".ERR: " & err.ToString)
            End Try
            cmd = Nothing
        End If
    End Sub

End Module
