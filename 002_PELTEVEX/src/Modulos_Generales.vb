' Resets the run parameters, loads one competition's settings from the general MySQL database into
' the shared DatosGenerales structures, and keeps a daily log file under c:\drasara\log. The
' parameters are reset to -1 first, so idCompe must be set afterwards and before
' ObtenerDatosGeneralesCompeticion builds its query. WriteLog appends to whatever path
' DatosGenerales.FicheroLogGeneral holds, and ComprobarSiCambioDeLog is what sets that path.
' ComprobarSiCambioDeLog gets the path from GetnbFicheroLog, which calls the two-argument
' CrearDirectoriosNecesarios to make sure the day's folder exists.
Imports System.IO
Imports PELTEVEX.Mdl_MySQL_Clf
Imports DRANEVIK

Module Modulos_Generales


    '------------------------------------------------------------------------------------------------------
    '                   INICIALIZAR PARÁMETROS INICIALES
    '------------------------------------------------------------------------------------------------------

    Sub InicializarParametrosIniciales()

        ' Seven parameters, from iXmlUnico to iClfFin, are set to -1, idCompe among them.
        DatosGenerales.Datos_Param.iXmlUnico = -1
        DatosGenerales.Datos_Param.iXml = -1
        DatosGenerales.Datos_Param.iJorFin = -1
        DatosGenerales.Datos_Param.iJorIni = -1
        DatosGenerales.Datos_Param.iCodFase = -1
        DatosGenerales.Datos_Param.idCompe = -1
        DatosGenerales.Datos_Param.iClfFin = -1


    End Sub


    '------------------------------------------------------------------------------------------------------
    '           OBTENER DATOS DE LA COMPETICIÓN E INICIALIZAR GRUPOS Y CLASIFICACIONES
    '------------------------------------------------------------------------------------------------------

    Public Function ObtenerDatosGeneralesCompeticion(ByRef szMensaje As String) As Short

        Dim dsDatos As New DataSet
        Dim dtCompe As New DataTable


        Dim adoCompe As Odbc.OdbcDataAdapter
        Dim sql As String


        Try
            ' The result is 0 on success and 2001 on every failure: a fill error, no matching row,
            ' or any conversion error caught by the outer handler. In the failure cases szMensaje
            ' carries the reason.
            ObtenerDatosGeneralesCompeticion = 0

            sql = " SELECT idCompeUnico, Temporada, nbCompe, idDeporte, idTipoCompe, idTipoEquipo, Division, PuntosGanar, PuntosPerder, PuntosEmpatar, Njornadas, idTipoClasificacion FROM Competiciones WHERE"
            ' Trim turns the numeric idCompe into text, which is joined straight into the WHERE
            ' clause.
            sql = sql & " idCompe = " & Trim(DatosGenerales.Datos_Param.idCompe)


            adoCompe = New Odbc.OdbcDataAdapter(sql, DatosGenerales.odbcMySQL)
            Try
                ' A failed Fill is handled here on its own: the raw exception text is logged and
                ' 2001 is returned at once, before strCompe or strClf are touched.
                adoCompe.Fill(dtCompe)
            Catch ex As Exception
                WriteLog(ex.ToString)
                szMensaje = "ERROR: " & ex.ToString
                Return 2001
            End Try


            ' Only row 0 is read and any further rows are ignored. A null or out-of-range column
            ' makes CShort or CInt throw, which the outer handler turns into 2001. Fields already
            ' assigned by then keep their new values.
            If dtCompe.Rows.Count > 0 Then
                With DatosGenerales.strCompe
                    .idCompe = DatosGenerales.Datos_Param.idCompe
                    .idCompeUnico = CInt(dtCompe.Rows(0).Item("idCompeUnico"))
                    .Temporada = CShort(dtCompe.Rows(0).Item("Temporada"))
                    .nbCompe = Trim(dtCompe.Rows(0).Item("nbCompe"))
                    .idDeporte = CShort(dtCompe.Rows(0).Item("idDeporte"))
                    .idTipoCompe = CShort(dtCompe.Rows(0).Item("idTipoCompe"))
                    .idTipoEquipo = CShort(dtCompe.Rows(0).Item("idTipoEquipo"))
                    .Division = CShort(dtCompe.Rows(0).Item("Division"))
                End With
                With DatosGenerales.strClf

                    .pGanar = CShort(dtCompe.Rows(0).Item("PuntosGanar"))
                    .pPerder = CShort(dtCompe.Rows(0).Item("PuntosPerder"))
                    .pEmpatar = CShort(dtCompe.Rows(0).Item("PuntosEmpatar"))
                    .nJornadas = CShort(dtCompe.Rows(0).Item("Njornadas"))

                    ' idTipoClasificacion packs two flags into one number. At 10000 or above,
                    ' bCargarElvitra is set and iTipoClf is -1. From 1001 to 9999 the ranking is
                    ' manual and the offset of 1000 is removed. Anything up to 1000 is used as it
                    ' stands.
                    If dtCompe.Rows(0).Item("idTipoClasificacion") >= 10000 Then
                        .bCargarElvitra = True
                        .iTipoClf = -1
                        .bManual = False
                    Else
                        If dtCompe.Rows(0).Item("idTipoClasificacion") > 1000 Then
                            .bCargarElvitra = False
                            ' Example: 1003 gives iTipoClf 3 with bManual True, while 10005 gives
                            ' bCargarElvitra True with iTipoClf -1.
                            .iTipoClf = CShort(dtCompe.Rows(0).Item("idTipoClasificacion") - 1000)
                            .bManual = True
                        Else
                            .bCargarElvitra = False
                            .iTipoClf = CShort(dtCompe.Rows(0).Item("idTipoClasificacion"))
                            .bManual = False

                        End If

                    End If

                End With

                ObtenerDatosGeneralesCompeticion = 0


            Else
                szMensaje = "No existe la competicción: " & Trim(DatosGenerales.Datos_Param.idCompe) & " en la base de datos general"
                ObtenerDatosGeneralesCompeticion = 2001
            End If


        Catch ex As Exception
            szMensaje = "ERROR: " & ex.ToString
            ' Unlike the Fill handler, this one logs the message with its "ERROR: " prefix.
            WriteLog(szMensaje)
            ObtenerDatosGeneralesCompeticion = 2001
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------
    '                   ESCRIBIR EN EL LOG
    '------------------------------------------------------------------------------------------------------

    Public Sub WriteLog(ByVal Texto As String)
        Dim h As Object

        ' Every failure, including an empty log path, is dropped silently, so logging never raises
        ' to the caller.
        Try
            ' The time of day is turned into text by Trim and used as the line prefix.
            h = TimeOfDay
            ' File number 1 is opened and closed within each call, so the log file is not held
            ' open between calls.
            FileOpen(1, RutaLocal(DatosGenerales.FicheroLogGeneral), OpenMode.Append)
            PrintLine(1, Trim(h) & " " & Texto)
            FileClose(1)

        Catch ex As Exception


        End Try
    End Sub

    '------------------------------------------------------------------------------------------------------
    '                   COMPROBAR EL DISCO Y CREAR LOS DIRECTORIO NECESARIOS
    '------------------------------------------------------------------------------------------------------

    Sub CrearDirectoriosNecesarios(ByVal path As String)

        Dim vDir() As String
        Dim sNewPath As String
        Dim szDisco As String = ""
        Dim sPath As String = ""
        Dim iPos As Short
        Dim i As Short

        ' UNC example: for "\\srv\share" iPos is 1, szDisco becomes "\" and sPath "srv\share", so
        ' the loop builds "\\srv" and then "\\srv\share".
        iPos = InStr(path, "\\")
        If iPos <> 0 Then
            szDisco = Mid(path, 1, iPos)
            sPath = Mid(path, iPos + 2)
        End If
        ' Drive example: for "c:\data\out" iPos is 2, szDisco becomes "c:" and sPath "data\out",
        ' giving "c:\data" and then "c:\data\out".
        iPos = InStr(path, ":")
        If iPos <> 0 Then
            szDisco = Mid(path, 1, iPos)
            sPath = Mid(path, iPos + 2)
        End If
        vDir = Split(sPath, "\")
        sNewPath = szDisco

        ' Each level is checked and created in turn. If one level fails, the failure is logged and
        ' the loop goes on to the next deeper level.
        For i = 0 To UBound(vDir)
            sNewPath = sNewPath & "\" & vDir(i)
            Try
                If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(sNewPath)) Then
                    My.Computer.FileSystem.CreateDirectory(RutaLocal(sNewPath))
                End If
            Catch ex As Exception
                WriteLog("Error, no se ha podido crear el directorio: " & sNewPath & ", Err: " & ex.ToString)
            End Try
        Next

    End Sub

    '------------------------------------------------------------------------------------------------------
    '                   OBTENER EL NÓMBRE DEL FICHERO DE LOG
    '------------------------------------------------------------------------------------------------------

    Function GetnbFicheroLog() As String

        Dim nbFile As String = ""
        Dim unico As String
        Dim nbDir As String
        Dim nbDirUnico As String
        Dim pathFicheroLog As String

        ' Builds yyyyMMdd from the local clock with zero padding, so month 3, day 7 give "03" and
        ' "07". This yields one folder, and so one log file, per day.
        unico = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        nbDir = "\drasara\log\" & unico
        ' The leading backslash in nbDir yields an empty first segment, which the two-argument
        ' overload skips.
        CrearDirectoriosNecesarios("c:", nbDir)

        nbDirUnico = "c:\drasara\log\" & unico
        pathFicheroLog = nbDirUnico & "\PelteVex.log"
        GetnbFicheroLog = pathFicheroLog

    End Function


    ''' <summary>
    ''' Returns True only when the day's log file did not exist yet, which is the first call on a
    ''' new day or on a fresh machine.
    ''' </summary>
    Function ComprobarSiCambioDeLog() As Boolean

        Dim pathFicheroLog As String

        Try
            ComprobarSiCambioDeLog = False
            pathFicheroLog = GetnbFicheroLog()
            ' Storing the path here is what points every later WriteLog call at the day's file.
            DatosGenerales.FicheroLogGeneral = pathFicheroLog
            If Not My.Computer.FileSystem.FileExists(RutaLocal(pathFicheroLog)) Then
                ComprobarSiCambioDeLog = True
                ' This header line, with the machine name and version, is what creates the new
                ' file. Later calls on the same day therefore find it and return False.
                WriteLog("**********  " + My.Computer.Name + "  *************   Version = " + DatosGenerales.version)

            End If


        Catch ex As Exception
            ' Any exception counts as no change of log.
            ComprobarSiCambioDeLog = False
        End Try

    End Function
    ''' <summary>
    ''' Takes the base and the relative path separately, skips blank segments from doubled or
    ''' leading separators, and swallows creation errors without logging them.
    ''' </summary>
    Sub CrearDirectoriosNecesarios(ByVal sDiscoBase As String, ByVal szDir As String)

        Dim vDir() As String
        Dim sNewPath As String
        Dim i As Short

        Try
            vDir = Split(szDir, "\")
            ' Makes sure the base ends in a separator. For example, "c:" with
            ' "\drasara\log\yyyyMMdd" builds "c:\drasara", "c:\drasara\log", then the day folder.
            If Mid$(sDiscoBase, Len(sDiscoBase), 1) <> "\" Then
                sNewPath = sDiscoBase & "\"
            Else
                sNewPath = sDiscoBase
            End If
            For i = 0 To vDir.Length - 1
                If Trim(vDir(i)) <> "" Then
                    sNewPath = sNewPath + vDir(i)
                    If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(sNewPath)) Then
                        Try
                            My.Computer.FileSystem.CreateDirectory(RutaLocal(sNewPath))
                        Catch ex As Exception
                        End Try
                        ' The separator is appended in both branches, so the next segment always
                        ' starts after a backslash.
                        sNewPath = sNewPath & "\"
                    Else
                        sNewPath = sNewPath & "\"
                    End If
                End If
            Next i

        Catch ex As Exception
            WriteLog("CrearDirectoriosNecesarios, ERR: " & ex.ToString)

        End Try
    End Sub

End Module
