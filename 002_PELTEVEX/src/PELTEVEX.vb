' Builds a competition's ranking table and can then export it to XML through DRANEVIK.
' Generar_Clasificacion is the only entry point. It stores the connection and folder arguments in
' shared variables and parses an "&"-separated key=value string into Datos_Param. It then loads
' the competition and either goes straight to the optional export or runs a fixed pipeline: phase
' and round lookup, dataset preparation, team loading, general calculations and one type-specific
' routine chosen by strClf.iTipoClf. The pipeline fills the ClasificacionTmp table of
' DsClasificacion, which is written to file, saved and optionally exported. Parameters, messages,
' the connection and the dataset are not fields of this class, so each call overwrites whatever
' the previous call left in them.
Imports System.Xml
Imports System.Object
Imports DRANEVIK.DRANEVIK

''' <summary>
''' The only field is the XML generator; everything else Generar_Clasificacion reads or writes is
''' shared state outside the class.
''' </summary>
Public Class PELTEVEX

    '   VARIABLES LOCALES
    Private xml_Generador As DRANEVIK.DRANEVIK

    ''' <summary>
    ''' Returns 0 on success or the code of the first step that fails, with sMensaje carrying the
    ''' text when the step supplies one. Known codes are -2000 for missing required parameters and
    ''' -10000 for a local folder or dataset exception. A positive 10000 means the table type has no
    ''' routine; anything else is passed through unchanged from a helper or the XML generator.
    ''' </summary>
    Public Function Generar_Clasificacion(ByVal bbdd As Odbc.OdbcConnection, ByVal sUnidad_Servidor As String, ByVal sUnidad_Almacen As String, ByVal sDirectorio_Almacen As String, _
                                       ByVal sUnidad_OnLine As String, ByVal sDirectorio_OnLine As String, ByVal sParam As String, ByRef sMensaje As String) As Int16

        Generar_Clasificacion = 0

        ComprobarSiCambioDeLog()

        ' Kept in a shared variable so the helpers called below can use it, and it is passed on to
        ' the XML generator as well.
        odbcMySQL = bbdd

        Datos_DLL.Unidad_Servidor = sUnidad_Servidor
        Datos_DLL.Unidad_Almacen = sUnidad_Almacen
        Datos_DLL.Unidad_OnLine = sUnidad_OnLine

        Datos_DLL.Directorio_Almacen = sDirectorio_Almacen
        Datos_DLL.Directorio_OnLine = sDirectorio_OnLine

        ' Each element is one "KEY=VALUE" pair, e.g. "COM=12&FAS=3&JORINI=1&JORFIN=5&XML=1" yields
        ' five elements.
        Datos_DLL.array_PARAM = Split(sParam, "&")

        ' Produces a four-digit year, then a two-digit month and a two-digit day, joined by
        ' underscores, so the text sorts in date order.
        Fecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & "_"
        Fecha = Fecha & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "_"
        Fecha = Fecha & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        InicializarParametrosIniciales()
        ' Cleared so that a type routine failing on this call cannot hand back a message left over
        ' from an earlier call.
        MensajeError = ""

        ' These three keys are optional and live in shared Datos_Param, so they are reset here.
        ' Without the reset, a value from a previous call would persist when the key is absent.
        Datos_Param.iXmlUnico = 0
        Datos_Param.iClfFin = 0
        Datos_Param.idDebug = 0

        Dim myArrayPar() As String
        Dim iResultado As Integer

        Dim nContParam As Short

        ' Keys are matched after UCase, so "com=12" and "COM=12" are equivalent; keys not listed
        ' below are ignored, and a repeated key keeps its last value.
        For nContParam = 0 To Datos_DLL.array_PARAM.Length - 1

            ' For "JORINI= 4" this gives ("JORINI", " 4"); the Trim in the Int16 branches removes
            ' the space before converting.
            myArrayPar = Split(Datos_DLL.array_PARAM(nContParam), "=")

            Select Case UCase(myArrayPar(0))

                Case "COM"

                    ' The competition id is converted with CInt, to Integer, unlike the other
                    ' numeric keys, which are narrowed to Int16.
                    Datos_Param.idCompe = CInt(myArrayPar(1))

                Case "FAS"

                    Datos_Param.iCodFase = CType(Trim(myArrayPar(1)), Int16)

                Case "JORINI"

                    Datos_Param.iJorIni = CType(Trim(myArrayPar(1)), Int16)

                Case "JORFIN"

                    Datos_Param.iJorFin = CType(Trim(myArrayPar(1)), Int16)

                Case "XML"

                    Datos_Param.iXml = CType(Trim(myArrayPar(1)), Int16)

                Case "XMLCODUNICO"

                    ' A non-numeric value such as "abc" falls back to 0, which later means "do not
                    ' add XMLCODUNICO to the export parameters".
                    If IsNumeric(myArrayPar(1)) Then

                        Datos_Param.iXmlUnico = CType(Trim(myArrayPar(1)), Int32)

                    Else

                        Datos_Param.iXmlUnico = 0

                    End If

                ' Any non-zero value here suppresses both XML exports further down, since they
                ' require iClfFin = 0.
                Case "CLFFIN"

                    Datos_Param.iClfFin = CType(Trim(myArrayPar(1)), Int16)

                Case "DEBUG"

                    Datos_Param.idDebug = CType(Trim(myArrayPar(1)), Int16)

            End Select

        Next

        ' Prefix shared by the error messages below, so each message names the competition, phase
        ' and round range that failed, e.g. "Comeptición: 12, CodFase: 3, JorIni: 1, JorFin: 5."
        MsgErrorParte1 = "Comeptición: " & Trim(Datos_Param.idCompe)
        MsgErrorParte1 = MsgErrorParte1 & ", CodFase: " & Trim(Datos_Param.iCodFase)
        MsgErrorParte1 = MsgErrorParte1 & ", JorIni: " & Trim(Datos_Param.iJorIni)
        MsgErrorParte1 = MsgErrorParte1 & ", JorFin: " & Trim(Datos_Param.iJorFin) & "."


        ' COM, FAS, JORINI and JORFIN are required. None of them was reset above, so any that
        ' still equals -1 after parsing stops the call before any folder or database work. Or
        ' evaluates all four comparisons, which is harmless here.
        If Datos_Param.idCompe = -1 Or _
            Datos_Param.iCodFase = -1 Or _
            Datos_Param.iJorIni = -1 Or _
            Datos_Param.iJorFin = -1 Then

            Generar_Clasificacion = -2000

            Exit Function

        End If


        Try

            ' The working folder is always on the local C: drive, independent of the drive
            ' arguments passed in.
            DiscoLocal = "c:"

            CrearDirectoriosNecesarios(DiscoLocal, "\Drasara\Clf\")

        Catch ex As Exception

            ' Only the exception text goes to the log; sMensaje is left untouched, so the caller
            ' gets the code without a message.
            Generar_Clasificacion = -10000

            WriteLog(ex.ToString)

            Exit Function

        End Try

        ' Fills strCompe and strClf, which every step below reads, so a missing competition or a
        ' failed read ends the call with its code.
        iResultado = ObtenerDatosGeneralesCompeticion(sMensaje)

        If iResultado <> 0 Then

            Generar_Clasificacion = iResultado

            Exit Function

        End If

        ' Competitions flagged this way skip the whole calculation; at most the XML export runs,
        ' and the call returns its result or 0.
        If strClf.bCargarElvitra Then

            Generar_Clasificacion = 0

            ' Export requires a non-empty storage drive, no CLFFIN override and XML=1. The same
            ' three-part test guards the export at the end of the normal path.
            If sUnidad_Almacen <> "" And Datos_Param.iClfFin = 0 And Datos_Param.iXml = 1 Then

                Dim sMsgError As String = ""
                ' For competition 12 with XMLCODUNICO=7 this builds
                ' "COM=12&FAS=0&JOR=0&XMLCODUNICO=7"; phase and round are always sent as 0.
                Dim sParamXml As String = "COM=" & Trim(strCompe.idCompe)

                sParamXml = sParamXml & "&FAS=0"
                sParamXml = sParamXml & "&JOR=0"

                If Datos_Param.iXmlUnico <> 0 Then

                    sParamXml = sParamXml & "&XMLCODUNICO=" & Trim(Datos_Param.iXmlUnico)

                End If

                ' A fresh generator is created for each export and released right after, so no
                ' generator state carries over between exports.
                xml_Generador = New DRANEVIK.DRANEVIK

                iResultado = xml_Generador.Generar_Xml(odbcMySQL, _
                                                       "CSF", _
                                                       sUnidad_Servidor, _
                                                       sUnidad_Almacen, _
                                                       sDirectorio_Almacen, _
                                                       sUnidad_OnLine, _
                                                       sDirectorio_OnLine, _
                                                       sParamXml, _
                                                       sMsgError)

                xml_Generador = Nothing

                ' On success the return value stays 0; on failure both the code and the
                ' generator's own message are handed back.
                If iResultado <> 0 Then

                    sMensaje = sMsgError

                    Generar_Clasificacion = iResultado

                End If

            End If

            Exit Function

        End If

        Dim iResul As Integer

        ' 100 is a non-error outcome meaning there is nothing to calculate, so the call returns 0
        ' without touching the dataset or the database. Negative values are failures; other values
        ' fall through to the calculation.
        iResul = BuscarFaseJornada()

        If iResul = 100 Then

            Generar_Clasificacion = 0

            Exit Function

        ElseIf iResul < 0 Then

            sMensaje = MsgErrorParte1 + " Error obteniendo la jornada y fase para las que hay que calcular la clasificaion, BuscarFaseJornada"

            Generar_Clasificacion = iResul

            Exit Function

        End If

        Try

            ' Must run before any step that fills ClasificacionTmp, since every later step works
            ' on tables in DsClasificacion.
            PrepararDatasetClasificacion(DsClasificacion)

        Catch ex As Exception

            Generar_Clasificacion = -10000

            WriteLog(ex.ToString)

            Exit Function

        End Try

        ' Fills ClasificacionTmp with the teams; the general calculations and the type routine
        ' below add to these rows and cannot start without them.
        iResultado = GetEquiposFromCalendarioDS(DsClasificacion, "ClasificacionTmp")

        If iResultado <> 0 Then

            sMensaje = MsgErrorParte1 + " Error, no se han podido obtener los equipos de la clasificación. Error en GetEquiposFromCalendario"

            Generar_Clasificacion = iResultado

            Exit Function

        End If

        ' Phase and round range come from strClf, as loaded with the competition, and not from the
        ' FAS/JORINI/JORFIN parameters parsed above.
        iResultado = Clf_CalculosGeneralesDS(DsClasificacion, "ClasificacionTmp", strClf.iCodFase, strClf.iJorIni, strClf.iJorFin)

        If iResultado <> 0 Then

            sMensaje = MsgErrorParte1 + " Error, no se han podido hacer los calculos generales de la clasificacion."

            Generar_Clasificacion = iResultado

            Exit Function

        End If

        ' Picks the ranking routine for the competition's table type. Every listed type except 5
        ' and 6 runs the routine with the matching number on ClasificacionTmp. On failure that
        ' routine's MensajeError becomes sMensaje and its code is returned.
        Select Case strClf.iTipoClf

            Case 1

                iResultado = ClasificacionTipo1("ClasificacionTmp")


                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 2

                iResultado = ClasificacionTipo2("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 3

                iResultado = ClasificacionTipo3("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 4

                iResultado = ClasificacionTipo4("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            ' Types 5 and 6 return success immediately, so for them nothing is written to file,
            ' saved or exported.
            Case 5

                iResultado = 0

                Generar_Clasificacion = iResultado

                Exit Function

            ' Same as type 5: success is returned without writing, saving or exporting.
            Case 6

                iResultado = 0

                Generar_Clasificacion = iResultado

                Exit Function

            Case 7

                iResultado = ClasificacionTipo7("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 8

                iResultado = ClasificacionTipo8("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 9

                iResultado = ClasificacionTipo9("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 10

                iResultado = ClasificacionTipo10("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 11

                iResultado = ClasificacionTipo11("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 12

                iResultado = ClasificacionTipo12("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 13

                iResultado = ClasificacionTipo13("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 14

                iResultado = ClasificacionTipo14("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 15

                iResultado = ClasificacionTipo15("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 16

                iResultado = ClasificacionTipo16("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 17

                iResultado = ClasificacionTipo17("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 18

                iResultado = ClasificacionTipo18("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 19

                iResultado = ClasificacionTipo19("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 20

                iResultado = ClasificacionTipo20("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 21

                iResultado = ClasificacionTipo21("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 22

                iResultado = ClasificacionTipo22("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 23

                iResultado = ClasificacionTipo23("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 24

                iResultado = ClasificacionTipo24("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 25

                iResultado = ClasificacionTipo25("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 26

                iResultado = ClasificacionTipo26("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 27

                iResultado = ClasificacionTipo27("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 28

                iResultado = ClasificacionTipo28("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If
            Case 29

                iResultado = ClasificacionTipo29("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If
            Case 30

                iResultado = ClasificacionTipo30("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If
            Case 31

                iResultado = ClasificacionTipo31("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 32

                iResultado = ClasificacionTipo32("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 33

                iResultado = ClasificacionTipo33("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 34

                iResultado = ClasificacionTipo34("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 35

                iResultado = ClasificacionTipo35("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 36

                iResultado = ClasificacionTipo36("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 37

                iResultado = ClasificacionTipo37("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 38

                iResultado = ClasificacionTipo38("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 39

                iResultado = ClasificacionTipo39("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 40

                iResultado = ClasificacionTipo40("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 41

                iResultado = ClasificacionTipo41("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 42

                iResultado = ClasificacionTipo42("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 43

                iResultado = ClasificacionTipo43("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 44

                iResultado = ClasificacionTipo44("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 45

                iResultado = ClasificacionTipo45("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            Case 46

                iResultado = ClasificacionTipo46("ClasificacionTmp")

                If iResultado <> 0 Then

                    sMensaje = MensajeError

                    Generar_Clasificacion = iResultado

                    Exit Function

                End If

            ' An unknown type returns positive 10000, distinct from the negative -10000 used for
            ' exceptions, and nothing is saved.
            Case Else

                iResultado = 10000

                sMensaje = "No esta implementado el tipo elegido"

                Generar_Clasificacion = iResultado

                Exit Function

        End Select

        ' Writes the finished ClasificacionTmp under the name "ClasificacionCompleta". The result
        ' of this call is not checked, so it never changes the return value.
        WriteToFileDataTable("ClasificacionCompleta", DsClasificacion, "ClasificacionTmp")

        ' A failed save or the XML export below can change the return value after this point.
        iResultado = ActualizarClasificacionEnBase(sMensaje)


        ' Runs before the save result is checked, so it runs even when
        ' ActualizarClasificacionEnBase reported a failure; its own result is not checked either.
        If strCompe.idCompeUnico = 6202 Then
            ' NBA - Carga Stats de la tabla 
            CargarClasificacionStats_NBA("basketball", "nba", strCompe.idCompe)
        End If

        ' A failed save ends the call here, so no XML is exported from data that did not reach the
        ' database.
        If iResultado <> 0 Then

            Generar_Clasificacion = iResultado

            Exit Function

        End If


        ' Same three conditions as the export on the early path: storage drive given, no CLFFIN
        ' override and XML=1.
        If sUnidad_Almacen <> "" And Datos_Param.iClfFin = 0 And Datos_Param.iXml = 1 Then

            Dim sMsgError As String = ""
            ' The id comes from strCompe, as loaded from the database, not from the COM parameter.
            Dim sParamXml As String = "COM=" & Trim(strCompe.idCompe)

            sParamXml = sParamXml & "&FAS=0"
            sParamXml = sParamXml & "&JOR=0"

            If Datos_Param.iXmlUnico <> 0 Then

                sParamXml = sParamXml & "&XMLCODUNICO=" & Trim(Datos_Param.iXmlUnico)

            End If

            ' As on the early path, a new generator is made for this single export and released
            ' immediately afterwards.
            xml_Generador = New DRANEVIK.DRANEVIK

            iResultado = xml_Generador.Generar_Xml(odbcMySQL, _
                                                   "CSF", _
                                                   sUnidad_Servidor, _
                                                   sUnidad_Almacen, _
                                                   sDirectorio_Almacen, _
                                                   sUnidad_OnLine, _
                                                   sDirectorio_OnLine, _
                                                   sParamXml, _
                                                   sMsgError)

            xml_Generador = Nothing

            ' On success the return value stays 0 from the start of the call; on failure both the
            ' code and the generator's own message are handed back.
            If iResultado <> 0 Then

                sMensaje = sMsgError

                Generar_Clasificacion = iResultado

            End If

        End If

    End Function

End Class
