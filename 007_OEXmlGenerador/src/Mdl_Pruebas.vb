''' <summary>
''' Generates files for four fixed test competitions (2192, 2201, 2195 and 73339) against the shared
''' odbcMySQL connection. Both subs must call AbrirBBDD first and CerrarBBDD last, and both quit
''' early if opening fails. PruebasRelacionadasConDocker sends every generation through
''' Generar_Fichero_Para_Envio_Automatico. ForzarEnviosPendientes instead picks a generator from
''' each code in a Select Case: DRANEVIK.Generar_Xml or PELTEVEX.Generar_Clasificacion, each given a
''' query string that starts with "COM=&lt;id&gt;". The module fields GeneradorClf and GeneradorXml
''' get a new instance for each generation and are set back to Nothing afterwards, so no generator
''' object lasts from one pass to the next.
''' </summary>
Module Mdl_Pruebas

    Private GeneradorClf As PELTEVEX.PELTEVEX
    Private GeneradorXml As DRANEVIK.DRANEVIK

    ''' <summary>
    ''' Pruebas para Docker
    ''' </summary>
    ''' <param name="odbcMysqlTmp">Conexion BBDD de mysql</param>
    ''' <remarks>Modificado 20160824</remarks>
    Public Sub PruebasRelacionadasConDocker(ByVal odbcMysqlTmp As Odbc.OdbcConnection)
        Dim fic As String

        ' Nothing runs unless AbrirBBDD reports success. On False the sub returns before any
        ' generation and without calling CerrarBBDD.
        If AbrirBBDD("W", bX64) = False Then
            Exit Sub
        End If
        ' fic has the same "COM=<id>" form as the parameter string built in
        ' ForzarEnviosPendientes. It is reset before each competition's group of calls. Every call
        ' uses the shared odbcMySQL connection, not the odbcMysqlTmp argument.
        fic = "COM=2192"
        WriteLog("Pruebas compe = 2192, Calcio")
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2192, "CAL", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2192, "CSF", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2192, "CMP", fic)
        WriteLog("Pruebas compe = 2192, Calcio, ejecutadas")
        WriteLog("Pruebas compe = 2201, 1ªDivision")
        fic = "COM=2201"
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2201, "CAL", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2201, "CSF", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2201, "CMP", fic)
        WriteLog("Pruebas compe = 2201 1ª division, ejecutadas")
        WriteLog("Pruebas compe = 2195, 2ªDivision")
        fic = "COM=2195"
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2195, "CAL", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2195, "CSF", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 2195, "CMP", fic)
        WriteLog("Pruebas compe = 2195 2ª division, ejecutadas")

        ' Only competition 73339 also gets the PRF code, so it makes four calls where the other
        ' competitions make three.
        WriteLog("Pruebas compe = 73339, MotoGP")
        fic = "COM=73339"
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 73339, "CAL", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 73339, "CSF", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 73339, "CMP", fic)
        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, 73339, "PRF", fic)
        WriteLog("Pruebas compe = 73339, MotoGP, ejecutadas")
        ' The connection is closed only after all thirteen generation calls have run in sequence.
        CerrarBBDD()
    End Sub

    ''' <summary>
    ''' Fuerza la generacion de los ficheros de las competiciones de prueba
    ''' </summary>
    ''' <remarks>Modificado 20170104</remarks>
    ''' <remarks>Modificado 20171116</remarks>
    ''' <remarks>Modificado 20180529</remarks>
    Public Sub ForzarEnviosPendientes()
        Dim bError As Boolean
        Dim cmd As Odbc.OdbcCommand
        Dim dt As DataTable
        Dim reg As Short
        Dim IdCompe As Integer
        Dim errorNumber As Integer
        Dim z As Short
        Dim errorTitle As String
        Dim adp As Odbc.OdbcDataAdapter
        ' Both arrays are declared with upper bound 4, which gives five slots each. Only indexes 0
        ' to 3 are filled and read.
        Dim idCompeticion(4) As Integer
        Dim strFecha As String
        Dim siglasAllanlizar(4) As String

        ' strFecha and errorTitle are computed once before the database is opened.
        strFecha = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
        ' Mid with start 1 and length 30 keeps at most the first 30 characters of the machine
        ' name. A shorter name is returned whole.
        errorTitle = Mid(Leer_Nombre_Maquina(), 1, 30)

        ' As in PruebasRelacionadasConDocker, a failed open ends the sub before any generation and
        ' without calling CerrarBBDD.
        If AbrirBBDD("W", bX64) = False Then
            Exit Sub
        End If

        'Standard
        idCompeticion(0) = 2192
        idCompeticion(1) = 2201
        idCompeticion(2) = 2195
        idCompeticion(3) = 73339
        siglasAllanlizar(0) = "CAL"
        siglasAllanlizar(1) = "CSF"
        siglasAllanlizar(2) = "CMP"
        siglasAllanlizar(3) = "PRF"
        'Paso 2 Recorre las siglas
        For reg = 0 To 2
            For z = 0 To 2
                IdCompe = idCompeticion(reg)
                Dim Siglas As String = siglasAllanlizar(z)
                ' msg is declared with an initializer inside the loop, so it starts empty on every
                ' pass and no error text carries over from the previous pair.
                Dim msg As String = ""
                Dim SQL As String
                Dim msgParametros As String
                ' This outer Try logs anything thrown outside the inner handlers and sets bError.
                ' The loop then moves on to the next pair instead of leaving the sub.
                Try
                    WriteLog("ComprobarEnviosPendientes, Generar: siglas = " & Trim(Siglas) & ", idCompe = " & Trim(IdCompe))
                    ' Picks the generator from the code. The first group goes to Generar_Xml with
                    ' only "COM=<id>". CGF and CSF go to Generar_Clasificacion with a longer
                    ' query. CRF goes to Generar_Xml with phase and round keys added.
                    Select Case Siglas
                        Case "CNC", "CAL", "CND", "QUC", "CMP", "AGE", "PRF"
                            'CAL: Calendario
                            SQL = "COM=" & Trim(IdCompe)
                            GeneradorXml = New DRANEVIK.DRANEVIK
                            Try
                                ' The server and store drives are fixed to "c:" and the store
                                ' directory to "\Drasara\Flash\". Only the online drive and
                                ' directory come from Unidad_Online and DirectorioOnline.
                                GeneradorXml = New DRANEVIK.DRANEVIK
                                ' Server and store drive are fixed to "c:" with the store
                                ' directory "\Drasara\Flash\". The online drive and directory
                                ' come from the module values Unidad_Online and DirectorioOnline.
                                errorNumber = GeneradorXml.Generar_Xml(odbcMySQL, Siglas, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, SQL, msg)

                                ' A non-zero return from the generator counts as failure. The log
                                ' line uses msg as it stands after the call, plus the code and the
                                ' competition id.
                                If errorNumber <> 0 Then
                                    'Si da error
                                    msgParametros = "Parametros de la llamada: " &
                                        " UnidadServidor = c:, " &
                                        "Unidad_Almacen = c:, " &
                                        "DirectorioAlmacen = \Drasara\Flash\, " &
                                        "Unidad_Online = " & Unidad_Online & ", " &
                                        "DirectorioOnline = " & DirectorioOnline
                                    ' msgParametros gathers the fixed drive and directory values
                                    ' and the query string into one description of the call.
                                    msgParametros &= ", parametros = " & SQL
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & msg)
                                    bError = True
                                End If
                            Catch exMDC As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & exMDC.ToString)
                                bError = True
                            End Try
                            ' Dropping the reference means the next pass builds a fresh DRANEVIK
                            ' instead of reusing this one.
                            GeneradorXml = Nothing

                        Case "CGF", "CSF"
                            ' For competition 2201 the finished string is
                            ' "COM=2201&FAS=0&JORINI=0&JORFIN=0&XMLCODUNICO=0&XML=1&CLFFIN=0".
                            ' Every key except COM is fixed, so only the id changes from pass to
                            ' pass.
                            SQL = ""
                            SQL = "COM=" & Trim(IdCompe)
                            SQL = SQL & "&FAS=0"
                            SQL = SQL & "&JORINI=0"
                            SQL = SQL & "&JORFIN=0"
                            SQL = SQL & "&XMLCODUNICO=0"
                            SQL = SQL & "&XML=1"
                            SQL = SQL & "&CLFFIN=0"

                            msg = ""
                            'Desde que el flash carga fichero el XML1 esta suspedido.. lo paso a windows
                            'LOG 20140815
                            GeneradorClf = New PELTEVEX.PELTEVEX
                            Try
                                ' Unlike Generar_Xml, this call takes no code argument. What it
                                ' produces is set entirely by the keys in SQL.
                                errorNumber = GeneradorClf.Generar_Clasificacion(odbcMySQL, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, SQL, msg)

                                If errorNumber <> 0 Then
                                    'Si da error
                                    msgParametros = "Parametros de la llamada: " &
                                        " UnidadServidor = c:, " &
                                        "Unidad_Almacen = c:, " &
                                        "DirectorioAlmacen = \Drasara\Flash\, " &
                                        "Unidad_Online = " & Unidad_Online & ", " &
                                        "DirectorioOnline = " & DirectorioOnline
                                    msgParametros &= ", parametros = " & SQL
                                    ' The log prefix names Generar_Clasificacion, so failures here
                                    ' can be told apart from Generar_Xml failures in the same run.
                                    WriteLog("ComprobarEnviosPendientes, Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & msg)
                                    bError = True
                                End If
                            Catch exMDC As Exception
                                WriteLog("ComprobarEnviosPendientes,Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & exMDC.ToString)
                                bError = True
                            End Try
                            ' Releasing the field here keeps GeneradorClf from holding an instance
                            ' into the next pass.
                            GeneradorClf = Nothing

                        Case "CRF"
                            SQL = ""
                            ' For competition 2195 this builds "COM=2195&FAS=0&JOR=0". It has one
                            ' JOR key instead of the JORINI/JORFIN pair used for classifications.
                            SQL = "COM=" & Trim(IdCompe)
                            SQL = SQL & "&FAS=0"
                            SQL = SQL & "&JOR=0"
                            msg = ""
                            'Desde que el flash carga fichero el XML1 esta suspedido.. lo paso a windows
                            'LOG 20140815
                            GeneradorXml = New DRANEVIK.DRANEVIK
                            Try
                                GeneradorXml = New DRANEVIK.DRANEVIK
                                ' This takes the same fixed drive and directory arguments as the
                                ' calendar case. Only the code and the query string are different.
                                errorNumber = GeneradorXml.Generar_Xml(odbcMySQL, Siglas, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, SQL, msg)

                                If errorNumber <> 0 Then
                                    'Si da error
                                    msgParametros = "Parametros de la llamada: " &
                                        " UnidadServidor = c:, " &
                                        "Unidad_Almacen = c:, " &
                                        "DirectorioAlmacen = \Drasara\Flash\, " &
                                        "Unidad_Online = " & Unidad_Online & ", " &
                                        "DirectorioOnline = " & DirectorioOnline
                                    msgParametros &= ", parametros = " & SQL
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & msg)
                                    bError = True
                                End If
                            Catch exMDC As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & exMDC.ToString)
                                bError = True
                            End Try
                            ' Releases the DRANEVIK instance, the same as at the end of the first
                            ' case.
                            GeneradorXml = Nothing

                    End Select
                Catch ex As Exception
                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", dentro del For.  err:" & ex.ToString)
                    bError = True
                End Try
            Next
        Next

        'Los de MotoGP pasan los 4
        For reg = 3 To 3
            For z = 0 To 3
                ' IdCompe is reassigned on every inner pass. It always resolves to 73339 here
                ' because reg stays at 3.
                IdCompe = idCompeticion(reg)
                Dim Siglas As String = siglasAllanlizar(z)
                Dim msg As String = ""
                Dim SQL As String
                Dim msgParametros As String
                Try
                    ' The log line is identical to the first loop's, so entries from the two loops
                    ' are told apart only by the id and the code.
                    WriteLog("ComprobarEnviosPendientes, Generar: siglas = " & Trim(Siglas) & ", idCompe = " & Trim(IdCompe))
                    Select Case Siglas
                        Case "CNC", "CAL", "CND", "QUC", "CMP", "AGE", "PRF"
                            'CAL: Calendario
                            SQL = "COM=" & Trim(IdCompe)
                            GeneradorXml = New DRANEVIK.DRANEVIK
                            Try
                                GeneradorXml = New DRANEVIK.DRANEVIK
                                ' PRF arrives here along with CAL and CMP and is sent to
                                ' Generar_Xml with just "COM=73339".
                                errorNumber = GeneradorXml.Generar_Xml(odbcMySQL, Siglas, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, SQL, msg)

                                If errorNumber <> 0 Then
                                    'Si da error
                                    msgParametros = "Parametros de la llamada: " &
                                        " UnidadServidor = c:, " &
                                        "Unidad_Almacen = c:, " &
                                        "DirectorioAlmacen = \Drasara\Flash\, " &
                                        "Unidad_Online = " & Unidad_Online & ", " &
                                        "DirectorioOnline = " & DirectorioOnline
                                    msgParametros &= ", parametros = " & SQL
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & msg)
                                    bError = True
                                End If
                            Catch exMDC As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & exMDC.ToString)
                                bError = True
                            End Try
                            GeneradorXml = Nothing

                        Case "CGF", "CSF"
                            SQL = ""
                            ' The CSF query has the same fixed keys as in the first loop. For
                            ' 73339 it becomes
                            ' "COM=73339&FAS=0&JORINI=0&JORFIN=0&XMLCODUNICO=0&XML=1&CLFFIN=0".
                            SQL = "COM=" & Trim(IdCompe)
                            SQL = SQL & "&FAS=0"
                            SQL = SQL & "&JORINI=0"
                            SQL = SQL & "&JORFIN=0"
                            SQL = SQL & "&XMLCODUNICO=0"
                            SQL = SQL & "&XML=1"
                            SQL = SQL & "&CLFFIN=0"

                            msg = ""
                            'Desde que el flash carga fichero el XML1 esta suspedido.. lo paso a windows
                            'LOG 20140815
                            GeneradorClf = New PELTEVEX.PELTEVEX
                            Try
                                ' Failures here are reported the same way as in the first loop: a
                                ' non-zero return or an exception is logged and sets bError, and
                                ' the loop goes on.
                                errorNumber = GeneradorClf.Generar_Clasificacion(odbcMySQL, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, SQL, msg)

                                If errorNumber <> 0 Then
                                    'Si da error
                                    msgParametros = "Parametros de la llamada: " &
                                        " UnidadServidor = c:, " &
                                        "Unidad_Almacen = c:, " &
                                        "DirectorioAlmacen = \Drasara\Flash\, " &
                                        "Unidad_Online = " & Unidad_Online & ", " &
                                        "DirectorioOnline = " & DirectorioOnline
                                    msgParametros &= ", parametros = " & SQL
                                    WriteLog("ComprobarEnviosPendientes, Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & msg)
                                    bError = True
                                End If
                            Catch exMDC As Exception
                                WriteLog("ComprobarEnviosPendientes,Generar_Clasificacion. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & exMDC.ToString)
                                bError = True
                            End Try
                            GeneradorClf = Nothing

                        Case "PRF"
                            SQL = ""
                            SQL = "COM=" & Trim(IdCompe)
                            msg = ""
                            'Desde que el flash carga fichero el XML1 esta suspedido.. lo paso a windows
                            'LOG 20140815
                            GeneradorXml = New DRANEVIK.DRANEVIK
                            Try
                                GeneradorXml = New DRANEVIK.DRANEVIK
                                errorNumber = GeneradorXml.Generar_Xml(odbcMySQL, Siglas, "c:", "c:", "\Drasara\Flash\", Unidad_Online, DirectorioOnline, SQL, msg)

                                If errorNumber <> 0 Then
                                    'Si da error
                                    msgParametros = "Parametros de la llamada: " &
                                        " UnidadServidor = c:, " &
                                        "Unidad_Almacen = c:, " &
                                        "DirectorioAlmacen = \Drasara\Flash\, " &
                                        "Unidad_Online = " & Unidad_Online & ", " &
                                        "DirectorioOnline = " & DirectorioOnline
                                    msgParametros &= ", parametros = " & SQL
                                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & msg)
                                    bError = True
                                End If
                            Catch exMDC As Exception
                                WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", err:" & exMDC.ToString)
                                bError = True
                            End Try
                            GeneradorXml = Nothing

                    End Select
                Catch ex As Exception
                    ' This is the outer safety net for each MotoGP code. An unexpected exception
                    ' is logged with "dentro del For" so it can be told apart from generator
                    ' errors.
                    WriteLog("ComprobarEnviosPendientes. Error Generando" & Siglas & ", Competicion ID = " & Trim(IdCompe) & ", dentro del For.  err:" & ex.ToString)
                    bError = True
                End Try
            Next
        Next

        ' Each generation is wrapped in its own Try, so the connection is still closed after
        ' failed generations. bError does not stop this call.
        CerrarBBDD()
    End Sub

End Module
