' Turns one request into a generated output file by filling module-level state and handing off to
' a preparer chosen by acronym. Generar_Xml stores the connection and folder settings, then parses
' a "KEY=VALUE&KEY=VALUE" string into Datos_Param. It checks the competition id and storage
' settings and creates the competition's storage folder and, unless remote, the online folder. It
' then loads competition and country data and calls one preparer, whose status and sMensaje it
' passes back. Each check exits early, so no folder is created and no generator runs until parsing
' and validation have passed.
Imports System
Imports System.Runtime.Serialization.Formatters.Binary
Imports ALVIREN.Mdl_Generales
Imports System.Data.Odbc
Imports ALVIREN.Mdl_Xml_DCO
Imports ALVIREN.Mdl_Xml_PB3
Imports ALVIREN.Mdl_Xml_CR3
Imports ALVIREN.Mdl_Xml_CRR
Imports ALVIREN.Mdl_Xml_TPA
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports ALVIREN.Mdl_Xml_PRF_MOTOR_MySql
Imports ALVIREN.Variables_Globales


Public Class ALVIREN

    ''' <summary>
    ''' Returns 0 on success or a status code, with the text in sMensaje: -2000 no COM, -2007 no
    ''' pool competition id, -4000 a storage or online folder missing or not created, -2001
    ''' unknown type, -1000 any exception, 999 when a generator
    ''' returns 0 but the error flag is still set. The inputs go into module-level state, so
    ''' each call overwrites the values from the previous one.
    ''' </summary>
    Public Function Generar_Xml(ByVal bbdd As Odbc.OdbcConnection, sTipoXml As String, sUnidad_Servidor As String, sUnidad_Almacen As String, sDirectorio_Almacen As String, sUnidad_OnLine As String, sDirectorio_OnLine As String, sParam As String, ByRef sMensaje As String) As Short

        Const sFuncion As String = "Generar_Xml"


        Dim con As Short = 0
        Dim iParam As Integer = 0

        ' The flag is raised before any work, so a preparer that returns 0 while leaving it set is
        ' reported as 999 at the end.
        bErrorGenerando = True

        Try

            Generar_Xml = 0

            'Si no hay maquina la saco
            Maquina = Mdl_Generales.Leer_Nombre_Maquina()
            ' The connection is kept in shared state rather than passed on, so the lookups and
            ' preparers called below all use the caller's connection.
            odbcMysql = bbdd

            ComprobarSiCambioDeLog()

            Unidad_Servidor = sUnidad_Servidor


            Datos_DLL.TipoXml = sTipoXml
            Datos_DLL.Unidad_Servidor = sUnidad_Servidor
            Datos_DLL.Unidad_Almacen = sUnidad_Almacen
            Datos_DLL.Unidad_OnLine = sUnidad_OnLine
            Datos_DLL.Directorio_Almacen = sDirectorio_Almacen
            Datos_DLL.Directorio_OnLine = sDirectorio_OnLine


            Const cSeparadorSiglas As String = "&"
            Const cSeparadorCampoBd As String = "="
            Dim array_PARAM() As String
            ' Each piece is still a raw "KEY=VALUE" pair at this point. An empty sParam yields a
            ' single empty piece, which matches no key and sets nothing.
            Datos_DLL.array_PARAM = Split(sParam, cSeparadorSiglas)

            ' A fresh record is built on every call, so values from an earlier call never carry
            ' over. Fields that are not set here, such as idCal or sSiglas, keep their defaults
            ' until a parameter supplies them.
            Datos_Param = New tParam
            Datos_Param.iCom = -1 'Al poner 0, da error que no se encuentra ningún valor porque no validará 0
            Datos_Param.sFecIni = ""
            Datos_Param.sFecFin = ""
            Datos_Param.iTabla = 0
            Datos_Param.iEqu = 0
            Datos_Param.sFecCrr = "" ' formato FechaJornada 14/02/2011
            Datos_Param.idFas = 0
            Datos_Param.idJor = 0
            Datos_Param.nEnvio = 0
            Datos_Param.sFecIni = ""
            Datos_Param.sFecFin = ""

            ' RUTINA PARA CARGAR LOS PARAMETROS DE LA LLAMADA DE CADA DLL

            For iParam = 0 To Datos_DLL.array_PARAM.Length - 1
                ' Keys are matched case-insensitively and unknown keys are ignored, and a repeated
                ' key keeps its last value. A piece without "=" fails on index 1, and a
                ' non-numeric value fails its conversion. Either error reaches the outer Catch and
                ' returns -1000.
                array_PARAM = Split(Datos_DLL.array_PARAM(iParam), cSeparadorCampoBd)

                Select Case UCase(array_PARAM(0))
                    Case "COM"
                        Datos_Param.iCom = CInt(array_PARAM(1))
                    Case "FECHAINI"
                        Datos_Param.sFecIni = Trim(array_PARAM(1))
                    Case "FECHAFIN"
                        Datos_Param.sFecFin = Trim(array_PARAM(1))
                    Case "IDCAL"
                        Datos_Param.idCal = CInt(Trim(array_PARAM(1)))
                    Case "FAS"
                        Datos_Param.idFas = CShort(Trim(array_PARAM(1)))
                    Case "JOR"
                        Datos_Param.idJor = CShort(Trim(array_PARAM(1)))
                    Case "FEC"
                        Datos_Param.sFecCrr = Trim(array_PARAM(1))
                    Case "CLI"
                        Datos_Param.iCli = CInt(Trim(array_PARAM(1)))
                    Case "DIRECTO"
                        Datos_Param.iDTO = CShort(Trim(array_PARAM(1)))
                    Case "URL"
                        Datos_Param.iURL = CShort(Trim(array_PARAM(1)))
                    Case "ITEM"
                        Datos_Param.iITEM = CShort(Trim(array_PARAM(1)))
                    Case "TABLA"
                        Datos_Param.iTabla = CInt(Trim(array_PARAM(1)))
                    Case "EQU"
                        Datos_Param.iEqu = CInt(Trim(array_PARAM(1)))
                    Case "SIGLAS"
                        Datos_Param.sSiglas = Trim(array_PARAM(1))
                    Case "LISTA"
                        Datos_Param.idLista = CInt(Trim(array_PARAM(1)))
                    Case "DES"
                        Datos_Param.sDes = Trim(array_PARAM(1))
                    Case "DURACION"
                        Datos_Param.bDuracion = CBool(Trim(array_PARAM(1)))
                    Case "IDCLIMASTER"
                        Datos_Param.iCliMaster = CInt(Trim(array_PARAM(1)))
                    Case "IDALIAS"
                        Datos_Param.iAlias = CInt(Trim(array_PARAM(1)))
                    Case "DIAS"
                        Datos_Param.nDias = CInt(Trim(array_PARAM(1)))
                    Case "NENVIO"
                        Datos_Param.nEnvio = CInt(Trim(array_PARAM(1)))
                End Select

            Next


            ' Only the -1 sentinel counts as missing. "COM=0" or another negative value passes
            ' this check and is handled at the next check.
            If Datos_Param.iCom = -1 Then
                sMensaje = "FALTA EL PARÁMETRO DE COMPETICIÓN (COM)"
                Generar_Xml = -2000
                Exit Function
            End If


            If Trim(Datos_DLL.Unidad_Almacen) = "" Or Trim(Datos_DLL.Directorio_Almacen) = "" Then
                sMensaje = "DIRECTORIO DE ALMACENAMIENTO INCORRECTO: " & sUnidad_Almacen & sDirectorio_Almacen
                Generar_Xml = -4000
                Exit Function
            End If

            ' Because -1 has already exited, this branch only sees 0 or other negative ids. For
            ' QUC or QUJ with "COM=0", the id is looked up instead. Other acronyms continue with
            ' the value as given.
            If Datos_Param.iCom <= 0 Then
                Select Case UCase(sTipoXml)
                    Case "QUC", "QUJ"
                        Datos_Param.iCom = Mdl_Qui.QUI_Sacar_id_Competicion()
                        If Datos_Param.iCom = -1 Then
                            sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
                            Generar_Xml = -2007
                            Exit Function
                        End If

                End Select
            End If

            ' The competition id is padded to five digits and appended as a subfolder. For
            ' example, Directorio_Almacen "XML\" with iCom 42 gives "XML\00042\".
            ' Crear_Directorios signals success with an empty string and failure with the message
            ' it returns.
            Dim sResultadoDirectorios As String = Crear_Directorios(Datos_DLL.Unidad_Almacen, Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\")

            If sResultadoDirectorios <> "" Then 'Error
                sMensaje = sResultadoDirectorios
                Generar_Xml = -4000
                Exit Function
            End If

            ' An online directory of "REMOTO" (any case) skips local creation. An exception thrown
            ' while creating it is swallowed and generation continues, whereas a returned error
            ' message still aborts with -4000.
            Try
                If UCase(Datos_DLL.Directorio_OnLine) <> "REMOTO" Then
                    sResultadoDirectorios = Crear_Directorios(Datos_DLL.Unidad_OnLine, Datos_DLL.Directorio_OnLine)

                    If sResultadoDirectorios <> "" Then 'Error
                        sMensaje = sResultadoDirectorios
                        Generar_Xml = -4000
                        Exit Function
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Competition data is loaded for every other acronym, including unrecognised ones,
            ' which are only rejected at the dispatch below.
            Select Case UCase(sTipoXml)
                Case "ACTUALIZA_QUI", "QUC", "QUJ" 'CARGA SÓLO CABECERA
                Case Else
                    Sacar_Datos_Competicion(Datos_Param.iCom)
            End Select

            CargarPaisesDataset()

            ' Several acronyms share one preparer, and the exact acronym remains in
            ' Datos_DLL.TipoXml. Each preparer returns its status and writes its text into
            ' sMensaje.
            Select Case UCase(sTipoXml)
                Case "CAL", "CNC", "CNF", "CDV", "CND"
                    con = Mdl_Xml_CNC.CNC_Preparar(sMensaje)
                Case "CSF"
                    con = Mdl_Xml_CSF.CSF_Preparar(sMensaje)
                Case "CMP", "CMJ"
                    con = Mdl_Xml_CMP.CMP_Preparar(sMensaje)
                Case "TPA"
                    con = Mdl_Xml_TPA.TPA_Preparar(sMensaje)
                Case "TTV"
                    con = Mdl_Xml_TTV.TTV_Preparar(sMensaje)
                Case "PB3"
                    con = Mdl_Xml_PB3.PB3_Preparar(sMensaje)
                Case "CRF", "CRR"
                    con = Mdl_Xml_CRR.CRR_Preparar(sMensaje)
                Case "CR3"
                    con = Mdl_Xml_CR3.CR3_Preparar(sMensaje)
                Case "ALI"
                    con = Mdl_Xml_ALI.ALI_Preparar(sMensaje)
                Case "U01"
                    con = Mdl_Xml_URL.URL_Preparar(sMensaje)
                Case "ACTUALIZA_QUI"
                    con = Mdl_Qui.ACTUALIZA_QUI_Preparar(sMensaje)
                Case "QUC", "QUJ"
                    con = Mdl_Xml_QUI.QUI_Preparar(sMensaje)
                Case "DCG"
                    con = Mdl_Xml_DCG.DCG_Preparar(sMensaje)
                Case "DCO"
                    con = Mdl_Xml_DCO.DCO_Preparar(sMensaje)
                Case "PRF"
                    con = PRF_MOTOR_Preparar_MySql(sMensaje)
                Case "POB", "POP"
                    con = Mdl_Xml_POB.POB_Preparar(sMensaje)
                Case "TCM", "TC1"
                    con = Mdl_Xml_TCM.TCM_Preparar(sMensaje)
                Case "RKG"
                    con = Mdl_Xml_Ranking.RKG_Preparar(sMensaje)
                Case "CCO"
                    con = Mdl_Xml_CCO.CCO_Preparar(sMensaje)

                Case "TX1"
                    con = Mdl_Txt.TX1_Preparar(sMensaje)
                Case "AGE"
                    con = Mdl_Xml_AGE.AGE_Preparar(sMensaje)
                ' By this point the folders have been created and the competition and country data
                ' loaded, even though no generator runs.
                Case Else
                    sMensaje = "No están contempladas las siglas en esta DLL " & UCase(Datos_DLL.TipoXml)
                    con = -2001
                    Exit Select
            End Select

            ' A zero status is trusted only if the preparer also cleared bErrorGenerando. Non-zero
            ' codes pass through unchanged.
            If con = 0 Then
                If bErrorGenerando = True Then
                    con = 999
                End If
            End If

            Generar_Xml = con

        Catch ex As Exception
            ' ex.ToString includes the exception type and stack trace as well as the message. Any
            ' failure in parsing, lookups or a preparer ends here.
            sMensaje = "ERROR " & ex.ToString
            Generar_Xml = -1000

        End Try

    End Function


End Class
