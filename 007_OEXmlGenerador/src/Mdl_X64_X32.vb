''' <summary>
''' Processes queued XML-generation requests from the EnviosPendientes table in three database
''' phases over the shared ODBC connection odbcMySQL. It first claims waiting rows by tagging them
''' with this machine's upper-cased name. It then reads every row carrying that tag and, for each
''' row, passes the competition id to DRANEVIK or PELTEVEX according to the Siglas code. Any failure
''' on a row closes and reopens the connection before the next row. Finally the connection is cycled
''' once more and all tagged rows are marked as sent; this must come last because the read and the
''' final update both match on the tag.
''' </summary>
Module Mdl_X64_X32
    ''' <summary>
    ''' Used only for the CGF and CSF codes; a new instance is created for each such row and set
    ''' back to Nothing afterwards, so no state carries between rows.
    ''' </summary>
    Private GeneradorClf As PELTEVEX.PELTEVEX
    ''' <summary>
    ''' Used for CRF and for the seven codes in the first Select Case branch; like GeneradorClf, it
    ''' is created per row and released afterwards.
    ''' </summary>
    Private GeneradorXml As DRANEVIK.DRANEVIK

    Public Sub ComprobarEnviosPendientes()
        Dim iRet As Integer
        Dim Error_Detected As Boolean
        Dim MySQL As String
        Dim Cmd As Odbc.OdbcCommand
        Dim dt As DataTable
        Dim iCodComp As Integer
        Dim Siglas As String
        Dim Param As String
        Dim Param_AmbIO As String
        Dim sFechaHora As String
        Dim DA As Odbc.OdbcDataAdapter

        sFechaHora = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")

        Dim sMaquina As String
        ' Only the first 30 characters are kept; this name, upper-cased, is what marks rows in
        ' FechaEnviado as claimed by this machine.
        sMaquina = Mid(Leer_Nombre_Maquina, 1, 30)

        ' Claim step: rows with Enviado 0 or 3 are moved to 100 and stamped with the machine name
        ' instead of a date, so the SELECT below, which filters on this machine's name, reads only
        ' rows this machine tagged.
        MySQL = "UPDATE  EnviosPendientes " & _
                " SET Enviado = 100, " & _
                "FechaEnviado = ? " & _
                "WHERE Enviado = 0 OR Enviado = 3"

        Cmd = New Odbc.OdbcCommand(MySQL, odbcMySQL)
        ' ODBC placeholders are positional, so the parameter name is ignored and only the order of
        ' AddWithValue calls binds values to the ? marks; here the single ? receives the machine
        ' name.
        Cmd.Parameters.AddWithValue("@FechaEnviado", UCase(sMaquina))
        Try
            ' EnviosPendientes.Enviado = 0==> Pendiente de envio
            '                          = 10==> En proceso de envio
            '                          = 100 ==> Maquina - elegida para generación XML
            '                          = 1==> Enviado
            '                          = 999 ==>> Error ==> FechaEnviado = "Fecha - Pendiente de enviar"
            '------------------------------------------------------------------------------------------
            iRet = Cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("ComprobarEnviosPendientes, " & ex.ToString)
            iRet = -1
        End Try
        Cmd = Nothing

        WriteLog("ComprobarEnviosPendientes. Peticiones de generar archivos XML =  " & Trim(iRet))

        ' iRet is -1 when the claim UPDATE throws. Rows left at 100 by an earlier early exit are
        ' picked up again by the next run whose claim succeeds.
        If iRet < 0 Then Exit Sub

        ' Reads every row tagged with this machine, not only those claimed a moment ago, with the
        ' newest request first, so rows left at 100 by an earlier run are included.
        MySQL = "SELECT * FROM EnviosPendientes " & _
                "WHERE Enviado = 100 AND " & _
                "FechaEnviado = ? " & _
                "ORDER BY FechaPeticion DESC"

        dt = New DataTable

        Try
            DA = New Odbc.OdbcDataAdapter(MySQL, odbcMySQL)
            DA.SelectCommand.Parameters.AddWithValue("@FechaEnviado", UCase(sMaquina))
            DA.Fill(dt)
            DA.Dispose()
        Catch ex As Exception
            WriteLog("ComprobarEnviosPendientes, SQL sentence: " & MySQL & ". ERR: " & ex.ToString)
            ' Returning here also skips the final update, so the claimed rows stay at 100 under
            ' this machine name.
            If DA IsNot Nothing Then DA.Dispose()
            Exit Sub
        End Try
        DA = Nothing

        If dt.Rows.Count > 0 Then
            Error_Detected = False
            ' The row count can exceed the claim count when earlier runs left tagged rows behind;
            ' for example, 3 rows claimed now plus 2 left over gives 5 rows, and iRet is reset to
            ' 5 so every row is visited.
            If Not iRet = dt.Rows.Count Then
                WriteLog("ComprobarEnviosPendientes. Incongruencia, iRet =  =  " & Trim(iRet) & ", dt.rows.count = " & Trim(dt.Rows.Count))
                iRet = dt.Rows.Count
            End If

            Dim i As Integer
            ' Visual Basic evaluates the For limit once on entry, so reusing iRet for the
            ' generators' return codes inside the loop does not change how many rows are
            ' processed.
            For i = 0 To iRet - 1
                iCodComp = dt.Rows(i)("idCompe")
                Siglas = dt.Rows(i)("Siglas")

                ' Cleared per row so that text logged on a failure belongs to this row's call.
                Param_AmbIO = ""

                Try
                    WriteLog("ComprobarEnviosPendientes, Generar: siglas = " & Trim(Siglas) & ", idCompe = " & Trim(iCodComp))

                    ' A Siglas value outside the listed codes matches no case and raises no error,
                    ' yet the row is still set to Enviado = 1 by the final update.
                    Select Case Siglas
                        Case "CNC", "CAL", "CND", "QUC", "CMP", "AGE", "PRF"
                            ' For idCompe 42 the parameter string is "COM=42".
                            Param = "COM=" & Trim(iCodComp)
                            GeneradorXml = New DRANEVIK.DRANEVIK

                            Try
                                GeneradorXml = New DRANEVIK.DRANEVIK
                                ' A non-zero return is treated as failure, and the contents of
                                ' Param_AmbIO are logged as the error text.
                                iRet = GeneradorXml.Generar_Xml(odbcMySQL, Siglas, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, Param, Param_AmbIO)
                                If Not iRet = 0 Then
                                    Dim s As String
                                    s = "Parametros de la llamada:  " & _
                                        "UnidadServidor = c:" & ", " & _
                                        "Unidad_Almacen = c:" & ", " & _
                                        "DirectorioAlmacen = \Drasara\Flash\" & ", " & _
                                        "Unidad_Online = " & Unidad_Online & ", " & _
                                        "DirectorioOnline = " & DirectorioOnline

                                    s = s & ", parametros = " & Param
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", err:" & Param_AmbIO)
                                    Error_Detected = True
                                End If
                            Catch ex As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", err:" & ex.ToString)
                                Error_Detected = True
                            End Try
                            GeneradorXml = Nothing

                        Case "CGF", "CSF"

                            Param = ""
                            Param = "COM=" & Trim(iCodComp)
                            ' Builds a query-string style list; for idCompe 42 the final value is
                            ' "COM=42&FAS=0&JORINI=0&JORFIN=0&XMLCODUNICO=0&XML=1&CLFFIN=0".
                            Param = Param & "&FAS=0"
                            Param = Param & "&JORINI=0"
                            Param = Param & "&JORFIN=0"
                            Param = Param & "&XMLCODUNICO=0"
                            Param = Param & "&XML=1"
                            Param = Param & "&CLFFIN=0"

                            Param_AmbIO = ""
                            GeneradorClf = New PELTEVEX.PELTEVEX

                            Try
                                ' Unlike Generar_Xml, this call takes no Siglas argument, so CGF
                                ' and CSF rows reach the classification generator with identical
                                ' parameters.
                                iRet = GeneradorClf.Generar_Clasificacion(odbcMySQL, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, Param, Param_AmbIO)
                                If Not iRet = 0 Then
                                    Dim s As String
                                    s = "Parametros de la llamada:  " & _
                                        "UnidadServidor = c:" & ", " & _
                                        "Unidad_Almacen = c:" & ", " & _
                                        "DirectorioAlmacen = \Drasara\Flash\" & ", " & _
                                        "Unidad_Online = " & Unidad_Online & ", " & _
                                        "DirectorioOnline = " & DirectorioOnline

                                    s = s & ", parametros = " & Param
                                    WriteLog("ComprobarEnviosPendientes, Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", err:" & Param_AmbIO)
                                    Error_Detected = True
                                End If
                            Catch ex As Exception
                                WriteLog("ComprobarEnviosPendientes,Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", err:" & ex.ToString)
                                Error_Detected = True
                            End Try
                            GeneradorClf = Nothing

                        Case "CRF"
                            Param = ""
                            Param = "COM=" & Trim(iCodComp)
                            Param = Param & "&FAS=0"
                            ' For idCompe 42 this yields "COM=42&FAS=0&JOR=0", which is passed to
                            ' the same Generar_Xml as in the first branch.
                            Param = Param & "&JOR=0"

                            Param_AmbIO = ""
                            GeneradorXml = New DRANEVIK.DRANEVIK
                            Try
                                GeneradorXml = New DRANEVIK.DRANEVIK
                                iRet = GeneradorXml.Generar_Xml(odbcMySQL, Siglas, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, Param, Param_AmbIO)
                                If Not iRet = 0 Then
                                    Dim s As String
                                    s = "Parametros de la llamada:  " & _
                                        "UnidadServidor = c:" & ", " & _
                                        "Unidad_Almacen = c:" & ", " & _
                                        "DirectorioAlmacen = \Drasara\Flash\" & ", " & _
                                        "Unidad_Online = " & Unidad_Online & ", " & _
                                        "DirectorioOnline = " & DirectorioOnline

                                    s = s & ", parametros = " & Param
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", err:" & Param_AmbIO)
                                    Error_Detected = True
                                End If
                            Catch ex As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", err:" & ex.ToString)
                                Error_Detected = True
                            End Try
                            GeneradorXml = Nothing

                    End Select

                Catch ex As Exception
                    ' Last-resort handler for errors inside the dispatch that escape the
                    ' per-branch handlers; it feeds the same reconnect step below.
                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(iCodComp) & ", dentro del For.  err:" & ex.ToString)
                    Error_Detected = True
                End Try

                ' At most one reconnect happens per failed row; if reopening fails, the rest of
                ' the loop and the final update are both skipped, leaving the remaining rows
                ' tagged at 100.
                If Error_Detected Then
                    'Se supone que ha habido un error de conexión pero no se si es pq
                    ' se ha caido el servidor o se ha perdido la conexión con el.
                    ' Entonces cierro la conexión y vuelvo a abrirla.
                    CerrarBBDD()
                    If Not AbrirBBDD("W", bX64) Then Exit Sub
                    Error_Detected = False
                End If
            Next
        End If

        dt = Nothing

        ' The connection is cycled unconditionally before the final update, even when no row
        ' failed or no rows were found.
        CerrarBBDD()
        If Not AbrirBBDD("W", bX64) Then Exit Sub

        ' Marks every row still tagged with this machine as sent, whether or not its generation
        ' succeeded; the first ? takes the new FechaEnviado and the second the machine name to
        ' match, bound in that order below.
        MySQL = "UPDATE  EnviosPendientes " & _
                " SET Enviado = 1, " & _
                "FechaEnviado = ? " & _
                "WHERE Enviado = 100 AND " & _
                "FechaEnviado = ?"

        Cmd = New Odbc.OdbcCommand(MySQL, odbcMySQL)
        ' The new value is the timestamp followed by the first 10 characters of the machine name;
        ' because it no longer equals the bare name, the SELECT in later runs will not read these
        ' rows again.
        Cmd.Parameters.AddWithValue("@FechaNueva", GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z") + Mid(UCase(sMaquina), 1, 10))
        Cmd.Parameters.AddWithValue("@FechaEnviado", UCase(sMaquina))
        Try
            ' EnviosPendientes.Enviado = 0==> Pendiente de envio
            '                          = 10==> En proceso de envio
            '                          = 100 ==> Maquina - elegida para generación XML
            '                          = 1==> Enviado
            '                          = 999 ==>> Error ==> FechaEnviado = "Fecha - Pendiente de enviar"
            '------------------------------------------------------------------------------------------
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' A failure here is only logged; the rows remain at 100 with the bare machine name, so
            ' the next run's SELECT picks them up and generates them again.
            WriteLog("ComprobarEnviosPendientes, Sql sentence: " & MySQL & ".ERR: " & ex.ToString)
        End Try

        Cmd = Nothing
    End Sub

End Module
