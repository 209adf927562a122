' Builds a preview XML file for a motor-sport competition from a MySQL database read over ODBC. It
' then checks the file's mandatory nodes and either queues it for remote sending or copies it to
' the online folder. PRF_MOTOR_Preparar_MySql dispatches on idDeporte. PRF_MOTOR_Generar opens the
' module-level streamWriter and calls the section writers in document order: general data,
' calendar, drivers and, for idDeporte 11, teams. Each writer runs its own query into a DataTable
' and writes lines straight to streamWriter. Several writers share the global sLinea buffer, so a
' line must be written before a routine that reuses it runs.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.IO
Imports System.Text

''' <summary>
''' Option Strict Off is what lets DataRow values, typed Object, be assigned to Integer, Short and
''' String variables and passed to Trim without casts. The conversions happen at run time, so a
''' DBNull or non-numeric value surfaces as an exception at the assignment rather than at compile
''' time.
''' </summary>
Module Mdl_Xml_PRF_MOTOR_MySql

    ''' <summary>
    ''' Values compared with Noticias.idSeccion. 20000 selects the circuit information row read by
    ''' PRF_MOTOR_Datos_Circuitos. 20001 selects the record rows read by
    ''' PRF_MOTOR_Seccion_Calendario_TEMP and PRF_MOTOR_Datos_ExtraCircuitos.
    ''' </summary>
    Public Const INFO_ADICIONAL_CIRCUITOS As Integer = 20000
    Public Const INFO_ADICIONAL_VUELTA_RAPIDA As Integer = 20001

    ''' <summary>
    ''' Compared against Datos_Compe.idDeporte. The value 10 switches on the related-modalities
    ''' competition list in the history queries and the MOD attribute on past-season elements.
    ''' </summary>
    Public Const MODALIDAD_FORMULA1_F1 As Integer = 10
    Public Const MODALIDAD_MOTOCICLISMO_MOTOGP As Integer = 1
    Public Const MODALIDAD_MOTOCICLISMO_MOTO2 As Integer = 2
    Public Const MODALIDAD_MOTOCICLISMO_MOTO3 As Integer = 3

    ''' <summary>
    ''' Entry point that returns a status code. idDeporte 10 and 11 go through the motor generator,
    ''' 9 and 109 are handed to PRF_CIC_Generar, and any other value returns 0 without writing a
    ''' file. sMensaje is ByRef so the generator's status or error text reaches the caller.
    ''' </summary>
    Public Function PRF_MOTOR_Preparar_MySql(ByRef sMensaje As String) As Short

        Dim Ret As Short
        Ret = 0

        Select Case (Datos_Compe.idDeporte)

            Case 11, 10
                ' Must run before PRF_MOTOR_Generar, because the DG line reads the round from
                ' Datos_JOR.idJor. Its return value is ignored.
                PRF_MOTOR_Sacar_datos_Jornada()
                Ret = PRF_MOTOR_Generar(sMensaje)

            Case 9, 109
                Ret = PRF_CIC_Generar(sMensaje)

        End Select

        Return Ret

    End Function

    ''' <summary>
    ''' Writes the whole file, validates it and delivers it, returning 0 on success. The other
    ''' results are: -9999 when Comprobar_Nodos_Xml reports missing nodes, -2003 when the local copy
    ''' fails, -3000 for an exception raised while writing (sMensaje then holds the exception text),
    ''' and the non-zero code from SalvarFicheroAEnviar. bErrorGenerando is set to False only on the
    ''' two delivery success paths, so the other results leave it as it was.
    ''' </summary>
    Private Function PRF_MOTOR_Generar(ByRef sMensaje As String) As Short

        Dim Ret As Short
        Dim sDe_Dnde As String
        Dim a_me As Exception, a_me2 As Exception

        Ret = 0
        ' The name is TipoXml, an underscore and iCom padded to five digits. For example, iCom 42
        ' gives TipoXml_00042.Xml. The store folder uses the same padded number, giving
        ' Directorio_Almacen & "00042\".
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"
        sDe_Dnde = Datos_DLL.Directorio_Almacen & _
                   String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The writer is opened before the Try, so an exception from RutaLocal or the StreamWriter
        ' constructor reaches the caller instead of becoming -3000. Append is False, so an
        ' existing file of the same name is overwritten. Encoding.UTF8 makes the writer emit a
        ' byte-order mark before the declaration.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDe_Dnde & sFichero_XML), False, Encoding.UTF8)

        Try
            ' Lines below are indented with tabs by depth: one for section tags, two for the
            ' elements inside them, three and four for their children.
            streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
            streamWriter.WriteLine("<Previas>")

            '-----------------
            PRF_MOTOR_Seccion_Datos_Generales()
            '-----------------
            streamWriter.WriteLine(Chr(9) & "<Calendario>")
            ' Each section writer logs a query failure and returns early, and the closing tags
            ' here are still written. A database error therefore gives an empty or shortened
            ' section rather than stopping the file.
            PRF_MOTOR_Seccion_Calendario()
            streamWriter.WriteLine(Chr(9) & "</Calendario>")
            '-----------------
            streamWriter.WriteLine(Chr(9) & "<Jugadores>")
            PRF_MOTOR_Seccion_Jugadores()
            streamWriter.WriteLine(Chr(9) & "</Jugadores>")
            '-----------------
            Select Case (Datos_Compe.idDeporte)
                ' Only idDeporte 11 gets an Equipos section, so idDeporte 10 files end after
                ' Jugadores.
                Case 11
                    streamWriter.WriteLine(Chr(9) & "<Equipos>")
                    PRF_MOTOR_Seccion_Equipos()
                    streamWriter.WriteLine(Chr(9) & "</Equipos>")
            End Select
            '-----------------
            streamWriter.WriteLine("</Previas>")

            ' The check below reads the file back by path, so the writer must be flushed and
            ' closed first to get every line onto disk.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            '-----------------------------------------------------------------------------
            ' FASE 3: COMPROBAR EL XML YA GENERADO CON LA ESTRUCTURA QUE CONTIENE LOS NODOS
            '         OBLIGATORIOS
            '-----------------------------------------------------------------------------
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDe_Dnde & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            If sMensaje <> "" Then
                'NO CUMPLE LA ESTRUCTURA DE LOS NODOS OBLIGATORIOS
                Return -9999
            End If

            ' The delivery mode comes from Directorio_OnLine. If its upper-cased text contains
            ' REMOTO, the stored file goes to SalvarFicheroAEnviar with Unidad_OnLine. Otherwise
            ' it is copied under the same name to Unidad_OnLine & Directorio_OnLine. Because UCase
            ' runs before InStr, a value such as "remoto\" also takes the first branch.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                Ret = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDe_Dnde & sFichero_XML, sMensaje)
                If Ret <> 0 Then
                    ' The helper's own message is wrapped with the file path, and Ret keeps the
                    ' helper's code as the function result.
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDe_Dnde & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). " + _
                               "Error: " & sMensaje
                    Return Ret
                End If
                ' INDICAR QUE EL FICHERO SE HA GENERADO BIEN 
                bErrorGenerando = False

            Else
                'GENERAR EL FICHERO EN LOCAL
                Try
                    'COPIAR FICHERO A SU DESTINO
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDe_Dnde & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))

                    ' INDICAR QUE EL FICHERO SE HA GENERADO BIEN 
                    bErrorGenerando = False
                    '
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

                Catch a_me2
                    ' The inner Catch returns -2003 itself, so copy failures never reach the outer
                    ' handler's -3000.
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDe_Dnde & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Ret = -2003
                    Return Ret
                End Try

            End If

        Catch a_me
            ' Any exception from the writing phase lands here. The writer is closed to release the
            ' file handle, but the partial file stays in the store folder.
            Ret = -3000
            sMensaje = a_me.ToString
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
        End Try

        Return Ret

    End Function
    ''' <summary>
    ''' Writes one CAL element per Calendario row of the current competition, in Jornada order. The
    ''' opening tag carries the round number, the place name and id, and the circuit attributes from
    ''' PRF_MOTOR_Datos_Circuitos. It is written before PRF_MOTOR_Seccion_Calendario_TEMP runs,
    ''' because that routine overwrites the shared sLinea while writing the past-season TEM
    ''' children.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Calendario()

        Dim sSQL As String
        Dim oDtsTabla As DataTable
        Dim i_dt As Integer
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        sSQL = "SELECT * FROM Calendario"
        sSQL = sSQL & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sSQL = sSQL & " ORDER BY Jornada"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_dt = 0 To oDtsTabla.Rows.Count - 1
            sLinea = "<CAL ID=" & Chr(34) & Trim(oDtsTabla.Rows(i_dt).Item("Jornada")) & Chr(34)
            sLinea = sLinea & " NBGP=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla.Rows(i_dt).Item("nbLoc"))) & Chr(34)
            sLinea = sLinea & " IDGP=" & Chr(34) & Trim(oDtsTabla.Rows(i_dt).Item("idLoc")) & Chr(34)

            ' The competition's Division is passed as the category to both the circuit lookup and
            ' the past-season lookup. PRF_MOTOR_Datos_Circuitos builds its text in its own local
            ' sLinea, so it does not disturb the line being built here.
            sLinea = sLinea & PRF_MOTOR_Datos_Circuitos(CLng(oDtsTabla.Rows(i_dt).Item("idEstadio")), Datos_Compe.Division)

            sLinea = sLinea & ">"
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

            ' idLoc and idEstadio go through CLng, so a DBNull in either column throws and ends
            ' generation through PRF_MOTOR_Generar's handler.
            PRF_MOTOR_Seccion_Calendario_TEMP(CLng(oDtsTabla.Rows(i_dt).Item("idLoc")), _
                                              CLng(oDtsTabla.Rows(i_dt).Item("idEstadio")), _
                                              Datos_Compe.Division)

            streamWriter.WriteLine(Chr(9) & Chr(9) & "</CAL>")
        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Writes one JUG element per driver row from JugadoresTemporadas for this competition. Each
    ''' element holds a Temporada block with current-season rounds and a Historico block with
    ''' earlier seasons. The opening tag comes from PRF_MOTOR_Seccion_Jugadores_JUG; this routine
    ''' adds the children and the closing tag. For idDeporte 11, PRF_MOTOR_Seccion_Jugadores_Resto
    ''' then appends drivers with no result row.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores()

        Dim sSQL As String
        Dim oDtsTabla As DataTable
        Dim i_jug As Integer
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception
        ' The drivers without a result in this competition are always listed after the others.
        Dim hayrestopilotos As Boolean = True

        ' DISTINCT covers the whole column list, including TEM.idEquipo. A driver registered with
        ' two teams in this competition therefore yields two rows and two JUG elements.
        sSQL = "SELECT DISTINCT JUG.idJugador, ncJugador, TEM.idEquipo, nbEquipo, FechaNac, Altura, Peso, JUG.Pais, PAI.PaisINT as PaisCOI "
        sSQL = sSQL & " FROM JugadoresTemporadas TEM"
        sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = TEM.idJugador"
        sSQL = sSQL & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = TEM.idEquipo"
        sSQL = sSQL & " LEFT OUTER JOIN Paises    PAI ON JUG.Pais = PAI.Pais"
        sSQL = sSQL & " WHERE idCompe  = " & Trim(Datos_Compe.idCompe)
        ' This condition narrows the LEFT JOIN to Jugadores. Registration rows whose driver is
        ' missing have a NULL JUG.idJugador and are dropped.
        sSQL = sSQL & "   AND JUG.idJugador > 0"

        sSQL = sSQL & " ORDER BY idJugador"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_jug = 0 To oDtsTabla.Rows.Count - 1

            PRF_MOTOR_Seccion_Jugadores_JUG(oDtsTabla.Rows(i_jug))

            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Temporada>")
            ' The row's idJugador is an Object and is converted to the Integer parameter at the
            ' call under Option Strict Off.
            PRF_MOTOR_Seccion_Jugadores_Temporada_Actual(oDtsTabla.Rows(i_jug).Item("idJugador"))
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Temporada>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Historico>")
            PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(oDtsTabla.Rows(i_jug).Item("idJugador"))
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Historico>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & "</JUG>")
        Next

        oDtsTabla = Nothing

        Select Case Datos_Compe.idDeporte
            Case 11
                If hayrestopilotos Then
                    PRF_MOTOR_Seccion_Jugadores_Resto()
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Writes one EQU element per team in EquiposTemporadas for the competition, sorted by team
    ''' name, with the same Temporada and Historico child layout as drivers. The opening tag,
    ''' including career totals and the first two drivers, comes from PRF_MOTOR_Seccion_Equipos_EQU.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos()

        Dim sSQL As String
        Dim oDtsTabla As DataTable
        Dim i_equ As Integer
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        ' EQU.* supplies idEquipo, nbEquipo and Pais. PaisCOI and nbEntrenador are added as
        ' aliases so the row has every column PRF_MOTOR_Seccion_Equipos_EQU reads.
        sSQL = "SELECT EQU.*"
        sSQL = sSQL & ", IFNULL(PaisINT, '') as PaisCOI"
        sSQL = sSQL & ", IFNULL(nbEntrenador, '') as nbEntrenador"
        sSQL = sSQL & " FROM EquiposTemporadas TEM"
        sSQL = sSQL & " LEFT OUTER JOIN Equipos       EQU ON EQU.idEquipo  = TEM.idEquipo"
        sSQL = sSQL & " LEFT OUTER JOIN Paises       PAIS ON PAIS.Pais  = EQU.Pais"
        sSQL = sSQL & " LEFT OUTER JOIN Entrenadores  ENT ON ENT.idEntrenador  = EQU.idEntrenador"
        ' The coach type filter sits in the ON clause. A team without a type 1 coach keeps its row
        ' and gets an empty ENT through IFNULL.
        sSQL = sSQL & "                                  AND ENT.idTipoEntrenador = 1"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & " ORDER BY nbEquipo"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_equ = 0 To oDtsTabla.Rows.Count - 1

            PRF_MOTOR_Seccion_Equipos_EQU(oDtsTabla.Rows(i_equ))

            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Temporada>")
            PRF_MOTOR_Seccion_Equipos_Temporada_Actual(oDtsTabla.Rows(i_equ).Item("idEquipo"))
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Temporada>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Historico>")
            PRF_MOTOR_Seccion_Equipos_Temporada_Anteriores(oDtsTabla.Rows(i_equ).Item("idEquipo"))
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Historico>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & "</EQU>")
        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Builds the EQU opening tag. It holds identity and country attributes, career totals from
    ''' PRF_MOTOR_Historico_Equipos_General, and the team's first two drivers as JUGNID and JUGNOM.
    ''' Each of those is a comma-separated pair in one attribute. Only idPuesto 1 registrations
    ''' count, taken in Dorsal order. The tag is left open for the caller to fill.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos_EQU(ByVal aRowEqu As DataRow)

        sLinea = "<EQU ID=" & Chr(34) & Trim(aRowEqu.Item("idEquipo")) & Chr(34)
        sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(aRowEqu.Item("nbEquipo"))) & Chr(34)
        sLinea = sLinea & " PAI=" & Chr(34) & ANSI_To_UTF8(Trim(aRowEqu.Item("Pais"))) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & ANSI_To_UTF8(Trim(aRowEqu.Item("PaisCOI"))) & Chr(34)
        sLinea = sLinea & " ENT=" & Chr(34) & ANSI_To_UTF8(Trim(aRowEqu.Item("nbEntrenador"))) & Chr(34)

        sLinea = sLinea & PRF_MOTOR_Historico_Equipos_General(aRowEqu.Item("idEquipo"))

        Dim sSQL2 As String
        Dim oDtsTabla2 As DataTable
        Dim i_pil As Integer
        Dim AdapterBDLocal2 As OdbcDataAdapter, ex_bd As Exception
        Dim sJUGNID As String, sJUGNOM As String
        Dim iPos As Short

        sSQL2 = "SELECT TEM.idJugador, IFNULL(ncJugador,'') as ncJugador "
        sSQL2 = sSQL2 & " FROM JugadoresTemporadas TEM"
        sSQL2 = sSQL2 & " LEFT OUTER JOIN Jugadores  JUG ON JUG.idJugador  = TEM.idJugador"
        sSQL2 = sSQL2 & " WHERE TEM.idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL2 = sSQL2 & "   AND TEM.idEquipo = " & Trim(aRowEqu.Item("idEquipo"))
        sSQL2 = sSQL2 & "   AND TEM.idPuesto = 1"
        sSQL2 = sSQL2 & " ORDER BY TEM.Dorsal"

        sJUGNID = "" : sJUGNOM = ""
        iPos = 0

        oDtsTabla2 = New DataTable
        Try
            AdapterBDLocal2 = New OdbcDataAdapter(sSQL2, odbcMysql)
            AdapterBDLocal2.Fill(oDtsTabla2)
            AdapterBDLocal2.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal2 = Nothing

        ' The quote that closes each attribute is added with the second driver, or by the Select
        ' Case below when fewer were read. Drivers 7 and 9 give JUGNID="7, 9". Only driver 7 gives
        ' JUGNID="7, ". No driver gives JUGNID=",".
        For i_pil = 0 To oDtsTabla2.Rows.Count - 1
            iPos = iPos + 1
            ' iPos counts the rows read. On the third row it becomes 3 and the loop stops, so
            ' later drivers are ignored and the Select Case below matches neither of its cases.
            If iPos > 2 Then Exit For
            If sJUGNID = "" Then
                sJUGNID = " JUGNID=" & Chr(34) & Trim(oDtsTabla2.Rows(i_pil).Item("idJugador"))
                sJUGNOM = " JUGNOM=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla2.Rows(i_pil).Item("ncJugador")))
            Else
                sJUGNID = sJUGNID & ", " & Trim(oDtsTabla2.Rows(i_pil).Item("idJugador")) & Chr(34)
                sJUGNOM = sJUGNOM & ", " & ANSI_To_UTF8(Trim(oDtsTabla2.Rows(i_pil).Item("ncJugador"))) & Chr(34)
            End If
        Next

        oDtsTabla2 = Nothing

        Select Case iPos
            Case 0
                sJUGNID = " JUGNID=" & Chr(34) & "," & Chr(34)
                sJUGNOM = " JUGNOM=" & Chr(34) & "," & Chr(34)
            Case 1
                sJUGNID = sJUGNID & ", " & Chr(34)
                sJUGNOM = sJUGNOM & ", " & Chr(34)
        End Select

        sLinea = sLinea & sJUGNID & sJUGNOM

        sLinea = sLinea & ">"
        streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

    End Sub
    ''' <summary>
    ''' Writes a JUG opening tag from a driver row and leaves it open for the caller's children and
    ''' &lt;/JUG&gt;. The row must have idJugador, ncJugador, idEquipo, FechaNac, Altura, Peso, Pais
    ''' and PaisCOI columns, which both PRF_MOTOR_Seccion_Jugadores and
    ''' PRF_MOTOR_Seccion_Jugadores_Resto select. FechaNac, Altura and Peso are written through
    ''' Trim, so they appear as their default string conversion.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_JUG(ByVal aRowJug As DataRow)

        sLinea = "<JUG ID=" & Chr(34) & Trim(aRowJug.Item("idJugador")) & Chr(34)
        sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(aRowJug.Item("ncJugador"))) & Chr(34)
        sLinea = sLinea & " CE=" & Chr(34) & Trim(aRowJug.Item("idEquipo")) & Chr(34)
        sLinea = sLinea & " FEC=" & Chr(34) & Trim(aRowJug.Item("FechaNac")) & Chr(34)
        sLinea = sLinea & " ALT=" & Chr(34) & Trim(aRowJug.Item("Altura")) & Chr(34)
        sLinea = sLinea & " PES=" & Chr(34) & Trim(aRowJug.Item("Peso")) & Chr(34)
        sLinea = sLinea & " PAI=" & Chr(34) & ANSI_To_UTF8(Trim(aRowJug.Item("Pais"))) & Chr(34)
        ' PACOI is written without ANSI_To_UTF8, unlike PAI.
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRowJug.Item("PaisCOI")) & Chr(34)
        ' PRF_MOTOR_Historico_Jugadores_General returns "" when it fails, and the tag is then
        ' written without the career attributes.
        sLinea = sLinea & PRF_MOTOR_Historico_Jugadores_General(aRowJug.Item("idJugador"))

        sLinea = sLinea & ">"
        streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

    End Sub
    ''' <summary>
    ''' Writes one JOR element per round in which the driver has an idClf 1, idPruebaUnico 1 row in
    ''' the current competition. Two self-joins on ClasificacionPruebas add, for the same round and
    ''' driver, the idPruebaUnico 5 position as PAR and the idClf 99 / idPruebaUnico 101 position as
    ''' GRAL. A missing joined row becomes an empty attribute through IFNULL. The local sLinea
    ''' shadows the module-level buffer.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_Temporada_Actual(ByVal iJug As Integer)

        Dim sSQL As String
        Dim sLinea As String
        Dim oDtsTabla As DataTable
        Dim i_jor As Integer, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        sSQL = "SELECT CLF.Jornada"
        sSQL = sSQL & ", CLF.Puesto as PuestoCarrera"
        sSQL = sSQL & ", IFNULL(CLF5.Puesto, '') as PuestoParrilla"
        sSQL = sSQL & ", IFNULL(CLFG.Puesto, '') as PuestoGeneral"
        sSQL = sSQL & ", nbEquipo"
        sSQL = sSQL & " FROM ClasificacionPruebas CLF"
        sSQL = sSQL & " LEFT OUTER JOIN Equipos              EQU  ON EQU.idEquipo = CLF.idEquipo"
        'Pruebas TC o Vuelta: Pertenece a los registros clasificables idClf = 1
        sSQL = sSQL & " LEFT OUTER JOIN ClasificacionPruebas CLF5 ON CLF5.idCompe = CLF.idCompe"
        sSQL = sSQL & "                                          AND CLF5.idClf   = 1"
        sSQL = sSQL & "                                          AND CLF5.Jornada = CLF.Jornada"
        sSQL = sSQL & "                                          AND CLF5.idJugador = CLF.idJugador"
        sSQL = sSQL & "                                          AND CLF5.idPruebaUnico = 5"  'Rec.PARRILLA (Posicion en Calificacion)
        sSQL = sSQL & " LEFT OUTER JOIN ClasificacionPruebas CLFG ON CLFG.idCompe = CLF.idCompe"
        sSQL = sSQL & "                                          AND CLFG.idClf   = 99"
        sSQL = sSQL & "                                          AND CLFG.Jornada = CLF.Jornada"
        sSQL = sSQL & "                                          AND CLFG.idJugador = CLF.idJugador"
        sSQL = sSQL & "                                          AND CLFG.idPruebaUnico = 101" 'GENERAL
        sSQL = sSQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND CLF.idClf   = 1"
        sSQL = sSQL & "   AND CLF.idJugador = " & Trim(iJug)
        sSQL = sSQL & "   AND CLF.idPruebaUnico = 1"
        sSQL = sSQL & " ORDER BY Jornada"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_jor = 0 To oDtsTabla.Rows.Count - 1
            ' Example: a driver placed 2nd in round 4, 5th in the idPruebaUnico 5 row and 3rd in
            ' the 101 row gives <JOR ID="4" PTO="2" EQU="..." PAR="5" GRAL="3"></JOR>.
            sLinea = "<JOR ID=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("Jornada")) & Chr(34)
            sLinea = sLinea & " PTO=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("PuestoCarrera")) & Chr(34)
            sLinea = sLinea & " EQU=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla.Rows(i_jor).Item("nbEquipo"))) & Chr(34)
            sLinea = sLinea & " PAR=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("PuestoParrilla")) & Chr(34)
            sLinea = sLinea & " GRAL=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("PuestoGeneral")) & Chr(34)
            sLinea = sLinea & "></JOR>"
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Writes one TEM element per earlier-season competition and team in which the driver appears
    ''' and has a positive final standing. Each element carries the final position, the team,
    ''' per-season counts from PRF_MOTOR_Historico_Jugadores_Datos_Temporada and, for idDeporte 10,
    ''' the Division. Competitions are limited to the idCompeUnico list built first. Both registered
    ''' drivers and those added by PRF_MOTOR_Seccion_Jugadores_Resto use this routine.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(ByVal idJugador As Integer)

        Dim sSQL As String
        Dim sICAT As Integer
        Dim sCAT As String
        Dim sLinea As String
        Dim oDtsTabla As DataTable
        Dim i_tem As Integer
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception
        Dim sLineaTemp As String, sCompeUnicos As String, iPos As Integer
        Dim sModalidesRelacionadas As String
        Dim i_cat, iCat As Integer

        'ANTES O DESPUES DE COMPROBAR
        'LA PRUEBA ACTUAL 
        'EL PILOTO ESTA EN LA TABLA CLASIF Y TIENE DATOS CLASIF.
        'PARA ENTONCES ACCEDER A LAS TABLAS DE HISTORICOS

        sLineaTemp = "" : sCompeUnicos = ""

        ' For idDeporte 10 below Division 4, the list is built from the Cat1, Cat2 and Cat3 fields
        ' of ModalidesRelacionadas read with GetCampoResultado. Values 3, 4 and 5 give "3,4,5",
        ' which fills the IN clause below.
        If Datos_Compe.idDeporte = MODALIDAD_FORMULA1_F1 And Datos_Compe.Division < 4 Then
            sModalidesRelacionadas = Datos_Compe.ModalidesRelacionadas
            For i_cat = 1 To 3
                sCAT = GetCampoResultado(sModalidesRelacionadas, "Cat" & Trim(i_cat))
                If sCompeUnicos = "" Then
                    sCompeUnicos = sCAT
                Else
                    sCompeUnicos = sCompeUnicos & "," & sCAT
                End If
            Next
        End If

        ' For idDeporte 11 the IN list holds only the current idCompeUnico. For any other sport,
        ' or idDeporte 10 with Division 4 or more, neither branch runs and the list stays empty.
        If Datos_Compe.idDeporte = 11 Then
            sCompeUnicos = Trim(Datos_Compe.idCompeUnico)
        End If

        sSQL = " SELECT DISTINCT(CLP.idCompe), CLP.idEquipo, COM.Division, COM.Temporada, EQU.nbEquipo FROM ClasificacionPruebas AS CLP, Competiciones COM, Equipos EQU"
        sSQL = sSQL & " WHERE CLP.idJugador = " & Trim(idJugador)
        sSQL = sSQL & " AND CLP.idCompe = COM.idCompe"
        sSQL = sSQL & " AND COM.idCompeUnico IN(" & sCompeUnicos & ")"
        ' Only seasons strictly earlier than the current Temporada count. DISTINCT gives one row
        ' per competition, team and season, newest season first.
        sSQL = sSQL & " AND COM.Temporada < " & Trim(Datos_Compe.Temporada)
        sSQL = sSQL & " AND EQU.idEquipo = CLP.idEquipo"
        sSQL = sSQL & " ORDER By COM.Temporada DESC"

        sICAT = 0

        sLinea = ""

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_tem = 0 To oDtsTabla.Rows.Count - 1

            iCat = 0

            ' Passing round 0 asks for the driver's idPruebaUnico 101 position at the
            ' competition's last Calendario round. GetPosicionJornadaPiloto returns -1 when there
            ' is no such row or the query fails, and the season is then skipped.
            iPos = GetPosicionJornadaPiloto(oDtsTabla.Rows(i_tem).Item("idCompe"), _
                                            iCat, _
                                            idJugador)

            If iPos > 0 Then 'EL PILOTO ESTA EN LA TABLA CLASIF Y TIENE DATOS CLASIF.

                sLineaTemp = "<TEM ID=" & Chr(34) & Trim(oDtsTabla.Rows(i_tem).Item("Temporada")) & Chr(34)
                ' A position above 80 is written as a dash: 85 gives PTO="-", 12 gives PTO="12".
                If iPos <= 0 Or iPos > 80 Then
                    sLineaTemp = sLineaTemp & " PTO=" & Chr(34) & "-" & Chr(34)
                Else
                    sLineaTemp = sLineaTemp & " PTO=" & Chr(34) & Trim(iPos) & Chr(34)
                End If
                ' Here the team name is upper-cased after conversion, unlike the EQU attribute of
                ' the current-season rows.
                sLineaTemp = sLineaTemp & " EQU=" & Chr(34) & UCase(ANSI_To_UTF8(oDtsTabla.Rows(i_tem).Item("nbEquipo"))) & Chr(34)

                sLineaTemp = sLineaTemp & PRF_MOTOR_Historico_Jugadores_Datos_Temporada(oDtsTabla.Rows(i_tem).Item("idCompe"), _
                                                                                        oDtsTabla.Rows(i_tem).Item("Temporada"), _
                                                                                           idJugador)

                ' The competition's Division is written as MOD only for idDeporte 10.
                Select Case (Datos_Compe.idDeporte)
                    Case MODALIDAD_FORMULA1_F1
                        sLineaTemp = sLineaTemp & " MOD=" & Chr(34) & Trim(oDtsTabla.Rows(i_tem).Item("Division")) & Chr(34)
                End Select

                sLineaTemp = sLineaTemp & " IDEQU=" & Chr(34) & Trim(oDtsTabla.Rows(i_tem).Item("idEquipo")) & Chr(34)

                sLineaTemp = sLineaTemp & "></TEM>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLineaTemp)
            End If
        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Writes one JOR element per round for the team in the current competition. It is built from
    ''' every idClf 1, idPruebaUnico 1 row whose idEquipo is this team, so each classified driver
    ''' contributes a numbered PTO/PAR pair. GRAL is the team's idClf 99 / idPruebaUnico 104
    ''' position for that round. Rows arrive sorted and are grouped by round in a buffered line,
    ''' which is written when the next round begins and once more after the loop.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos_Temporada_Actual(ByVal iEqu As Integer)

        Dim sSQL As String
        Dim oDtsTabla As DataTable
        Dim Jornada_Actual As Short
        Dim iPiloto As Short
        Dim sLineaTemporada As String
        Dim i_jor As Integer, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception


        sSQL = "SELECT CLF.Jornada"
        sSQL = sSQL & ", CLF.Puesto as PuestoCarrera"
        sSQL = sSQL & ", IFNULL(CLF5.Puesto, '') as PuestoParrilla"
        sSQL = sSQL & ", IFNULL(CLFG.Puesto, '') as PuestoGeneral"
        sSQL = sSQL & ", ncJugador"
        sSQL = sSQL & " FROM ClasificacionPruebas CLF"
        sSQL = sSQL & " LEFT OUTER JOIN Jugadores              JUG  ON JUG.idJugador = CLF.idJugador"
        'Pruebas TC o Vuelta: Pertenece a los registros clasificables idClf = 1
        sSQL = sSQL & " LEFT OUTER JOIN ClasificacionPruebas CLF5 ON CLF5.idCompe = CLF.idCompe"
        sSQL = sSQL & "                                          AND CLF5.idClf   = 1"
        sSQL = sSQL & "                                          AND CLF5.Jornada = CLF.Jornada"
        sSQL = sSQL & "                                          AND CLF5.idJugador = CLF.idJugador"
        sSQL = sSQL & "                                          AND CLF5.idPruebaUnico = 5"  'Rec.PARRILLA (Posicion en Calificacion)
        sSQL = sSQL & " LEFT OUTER JOIN ClasificacionPruebas CLFG ON CLFG.idCompe = CLF.idCompe"
        sSQL = sSQL & "                                          AND CLFG.idClf   = 99"  'GENERAL
        sSQL = sSQL & "                                          AND CLFG.Jornada = CLF.Jornada"
        sSQL = sSQL & "                                          AND CLFG.idEquipo = CLF.idEquipo"
        sSQL = sSQL & "                                          AND CLFG.idPruebaUnico = 104" 'GENERAL
        sSQL = sSQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND CLF.idClf   = 1"  'El equipo sale del registro del piloto PUNTUABLE (1)
        sSQL = sSQL & "   AND CLF.idEquipo = " & Trim(iEqu)
        sSQL = sSQL & "   AND CLF.idPruebaUnico = 1"
        ' Rows are sorted by Jornada and then by race position. Within a round, PTO1/PAR1
        ' therefore belong to the team's better-placed driver and PTO2/PAR2 to the next.
        sSQL = sSQL & " ORDER BY 1, 2"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        Jornada_Actual = 0 : sLineaTemporada = ""
        For i_jor = 0 To oDtsTabla.Rows.Count - 1

            ' A change of Jornada completes and writes the previous round's line before a new one
            ' starts. Jornada_Actual 0 means nothing is buffered yet, so the first row writes
            ' nothing.
            If Jornada_Actual <> oDtsTabla.Rows(i_jor).Item("Jornada") Then
                If Jornada_Actual <> 0 Then
                    ' Missing slots are padded so every JOR has both PTO1/PAR1 and PTO2/PAR2. A
                    ' round with one driver placed 4th, 6th in the PAR row, ends with PTO1="4"
                    ' PAR1="6" PTO2="" PAR2="". A third driver in the same round adds PTO3/PAR3,
                    ' with no cap.
                    If InStr(sLineaTemporada, "PTO1") = 0 Then
                        sLineaTemporada = sLineaTemporada & " PTO1=" & Chr(34) & Chr(34) & " PAR1=" & Chr(34) & Chr(34)
                    End If
                    If InStr(sLineaTemporada, "PTO2") = 0 Then
                        sLineaTemporada = sLineaTemporada & " PTO2=" & Chr(34) & Chr(34) & " PAR2=" & Chr(34) & Chr(34)
                    End If

                    sLineaTemporada = sLineaTemporada & "></JOR>"
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLineaTemporada)
                End If
                sLineaTemporada = "<JOR ID=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("Jornada")) & Chr(34)
                sLineaTemporada = sLineaTemporada & " GRAL=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("PuestoGeneral")) & Chr(34)
                iPiloto = 0
            End If

            ' iPiloto numbers the drivers within the current round, starting again at 1 after each
            ' reset above.
            iPiloto = iPiloto + 1

            sLineaTemporada = sLineaTemporada & " PTO" & Trim(iPiloto) & "=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("PuestoCarrera")) & Chr(34)
            sLineaTemporada = sLineaTemporada & " PAR" & Trim(iPiloto) & "=" & Chr(34) & Trim(oDtsTabla.Rows(i_jor).Item("PuestoParrilla")) & Chr(34)

            Jornada_Actual = oDtsTabla.Rows(i_jor).Item("Jornada")
        Next

        oDtsTabla = Nothing

        ' The loop only writes a round when the next one starts, so the last buffered round is
        ' written here. With no rows the buffer stays empty and nothing is written.
        If Trim(sLineaTemporada) <> "" Then
            If InStr(sLineaTemporada, "PTO1") = 0 Then
                sLineaTemporada = sLineaTemporada & " PTO1=" & Chr(34) & Chr(34) & " PAR1=" & Chr(34) & Chr(34)
            End If
            If InStr(sLineaTemporada, "PTO2") = 0 Then
                sLineaTemporada = sLineaTemporada & " PTO2=" & Chr(34) & Chr(34) & " PAR2=" & Chr(34) & Chr(34)
            End If

            sLineaTemporada = sLineaTemporada & "></JOR>"
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLineaTemporada)
        End If

    End Sub
    ''' <summary>
    ''' Writes one TEM element per competition in which the team has a positive idPruebaUnico 104
    ''' position at the last Calendario round. Each element carries that position, the
    ''' per-competition counts from PRF_MOTOR_Historico_Equipos_Datos_Temporada and, for idDeporte
    ''' 10, the Division.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Equipos_Temporada_Anteriores(ByVal idEquipo As Integer)

        Dim sSQL As String
        Dim sICAT As Short
        Dim oDtsTabla As DataTable
        Dim i_tem As Integer
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception
        Dim sLineaTemp, sCompeUnicos As String
        Dim iPos As Integer
        Dim Division As Short

        'ANTES O DESPUES DE COMPROBAR
        'LA PRUEBA ACTUAL 
        'EL PILOTO ESTA EN LA TABLA CLASIF Y TIENE DATOS CLASIF.
        'PARA ENTONCES ACCEDER A LAS TABLAS DE HISTORICOS

        sLineaTemp = "" : sCompeUnicos = ""

        sCompeUnicos = Trim(Datos_Compe.idCompeUnico)

        ' Competitions are chosen only by the team having idPruebaUnico 104 rows, with no season
        ' or idCompeUnico condition in the query, newest season first.
        sSQL = "SELECT DISTINCT(CLP.idCompe), COM.Temporada, COM.Division FROM ClasificacionPruebas CLP, Competiciones COM "
        sSQL = sSQL & " WHERE idEquipo = " & Trim(idEquipo)
        sSQL = sSQL & " AND idPruebaUnico = 104"
        sSQL = sSQL & " AND CLP.idCompe = COM.idCompe"
        sSQL = sSQL & " ORDER BY COM.Temporada DESC"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        sICAT = 0

        sLineaTemp = ""
        For i_tem = 0 To oDtsTabla.Rows.Count - 1

            Dim iJor As Integer
            iJor = 0

            ' Round 0 gives the team's idPruebaUnico 104 position at the competition's last
            ' Calendario round. -1, meaning no row or a failed query, skips the competition.
            iPos = GetPosicionJornadaEquipo(oDtsTabla.Rows(i_tem).Item("idCompe"), _
                                            iJor, _
                                            idEquipo)

            If iPos > 0 Then 'EL EQUIPO ESTA EN LA TABLA CLASIF Y TIENE DATOS CLASIF.

                sLineaTemp = "<TEM ID=" & Chr(34) & Trim(oDtsTabla.Rows(i_tem).Item("Temporada")) & Chr(34)
                ' Positions above 80 are written as a dash, so 90 gives PTO="-".
                If iPos < 0 Or iPos > 80 Then
                    sLineaTemp = sLineaTemp & " PTO=" & Chr(34) & "-" & Chr(34)
                Else
                    sLineaTemp = sLineaTemp & " PTO=" & Chr(34) & Trim(iPos) & Chr(34)
                End If

                ' Division is set from the row for idDeporte 10 and to 0 for 11, but it is only
                ' written as MOD for idDeporte 10.
                Select Case Datos_Compe.idDeporte
                    Case MODALIDAD_FORMULA1_F1
                        Division = oDtsTabla.Rows(i_tem).Item("Division")
                    Case 11
                        Division = 0
                End Select

                sLineaTemp = sLineaTemp & PRF_MOTOR_Historico_Equipos_Datos_Temporada(oDtsTabla.Rows(i_tem).Item("idCompe"), _
                                                                                      oDtsTabla.Rows(i_tem).Item("Temporada"), _
                                                                                            idEquipo)

                Select Case (Datos_Compe.idDeporte)
                    Case MODALIDAD_FORMULA1_F1
                        sLineaTemp = sLineaTemp & " MOD=" & Chr(34) & Trim(Division) & Chr(34)
                End Select

                sLineaTemp = sLineaTemp & "></TEM>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLineaTemp)
            End If

        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Appends JUG elements for drivers with no ClasificacionPruebas row in the current
    ''' competition. Candidates are drivers of the same idDeporte whose idDemarcacion equals the
    ''' competition's Division, excluding idEquipo 9999. The comma join to Paises is an inner join,
    ''' so a driver whose Pais has no Paises row is left out. The team comes from
    ''' Jugadores.idEquipo, not from a season registration.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Jugadores_Resto()

        ' Jugadores/Pilotos que no han corrido ninguna prueba en la CC.AA. seleccionada.
        ' Se deben de dar de alta con los datos correspondientes y sin temporada 

        Dim sSQL As String
        Dim oDtsTabla As DataTable
        Dim i_jug As Integer
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        ' The column names and aliases match what PRF_MOTOR_Seccion_Jugadores_JUG reads, so the
        ' same tag writer serves both driver lists.
        sSQL = "SELECT idJugador, ncJugador, EQU.idEquipo, EQU.nbEquipo, FechaNac, Altura, Peso, JUG.Pais, PAI.PaisINT AS PaisCOI "
        sSQL = sSQL & " FROM Paises PAI, Jugadores JUG"
        sSQL = sSQL & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = JUG.idEquipo"
        sSQL = sSQL & " WHERE JUG.idDeporte = " & Trim(Datos_Compe.idDeporte)
        sSQL = sSQL & "   AND JUG.idDemarcacion = " & Trim(Datos_Compe.Division)
        sSQL = sSQL & "   AND JUG.idEquipo <> 9999" 'para los pilotos sin asignar
        sSQL = sSQL & "   AND idJugador NOT IN (SELECT idJugador FROM ClasificacionPruebas WHERE idCompe = " & Trim(Datos_Compe.idCompe) & ")"
        sSQL = sSQL & "   AND PAI.Pais = JUG.Pais"
        sSQL = sSQL & " ORDER BY idJugador"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_jug = 0 To oDtsTabla.Rows.Count - 1

            PRF_MOTOR_Seccion_Jugadores_JUG(oDtsTabla.Rows(i_jug))

            ' An empty Temporada block keeps the same child layout as registered drivers.
            ' Historico is still filled from earlier seasons.
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Temporada>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Temporada>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "<Historico>")
            PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores(oDtsTabla.Rows(i_jug).Item("idJugador"))
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & "</Historico>")
            streamWriter.WriteLine(Chr(9) & Chr(9) & "</JUG>")
        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Returns the driver's career attributes NCAM, NVIC, NPOD, NPOL, NPUN and NGP as an attribute
    ''' string for the JUG tag. The values come from five separate queries over the competitions
    ''' whose idCompeUnico is in the related list, up to and including the current season. A logged
    ''' query failure returns "", and any other exception is caught by the outer Try, which also
    ''' returns "".
    ''' </summary>
    Private Function PRF_MOTOR_Historico_Jugadores_General(ByVal idJugador As Long) As String

        Dim sSQL, sCOMPEUNICO, sSelect As String
        Dim sHistorico, sModalidesRelacionadas, sCAT As String
        Dim oDtsTabla As DataTable
        Dim AdapterBDLocal As OdbcDataAdapter, iCont As Integer
        Dim ex_bd1, ex_bd4 As Exception, Media As Integer, Carreras As Integer
        Dim i_cat As Integer

        Try

            PRF_MOTOR_Historico_Jugadores_General = ""
            sHistorico = ""
            sCOMPEUNICO = ""

            ' Same competition list as in PRF_MOTOR_Seccion_Jugadores_Temporada_Anteriores: the
            ' Cat1 to Cat3 values for idDeporte 10 below Division 4, or the current idCompeUnico
            ' for idDeporte 11.
            If Datos_Compe.idDeporte = MODALIDAD_FORMULA1_F1 And Datos_Compe.Division < 4 Then
                sModalidesRelacionadas = Datos_Compe.ModalidesRelacionadas
                For i_cat = 1 To 3
                    sCAT = GetCampoResultado(sModalidesRelacionadas, "Cat" & Trim(i_cat))
                    If sCOMPEUNICO = "" Then
                        sCOMPEUNICO = sCAT
                    Else
                        sCOMPEUNICO = sCOMPEUNICO & "," & sCAT
                    End If
                Next
            End If

            If Datos_Compe.idDeporte = 11 Then
                sCOMPEUNICO = Trim(Datos_Compe.idCompeUnico)
            End If

            'JUGADOR_CAMPEONATOS
            sSelect = "SELECT COUNT(CLP.Puesto) FROM ClasificacionPruebas CLP WHERE Puesto = 1"
            sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
            sSelect = sSelect & " AND idPruebaUnico = 101"
            ' NCAM counts Puesto 1 in the idPruebaUnico 101 rows only at the last Calendario round
            ' of each competition, so leading after an earlier round is not counted.
            sSelect = sSelect & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = CLP.idCompe)"
            ' Competitions come from CompeticionesUID_Detalle by idCompeUnico, with Temporada up
            ' to and including the current one, so the current competition's rows count too.
            sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

            oDtsTabla = New DataTable
            Try
                AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
                AdapterBDLocal.Fill(oDtsTabla)
                AdapterBDLocal.Dispose()
            Catch ex_bd1
                Call WriteLog(ex_bd1.ToString)
                Exit Function
            End Try
            AdapterBDLocal = Nothing

            If oDtsTabla.Rows.Count > 0 Then
                ' COUNT returns a single row, and its value is converted to Integer implicitly.
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = 0
            End If

            oDtsTabla = Nothing

            sHistorico = sHistorico & " NCAM=" & Chr(34) & Trim(iCont) & Chr(34)

            'JUGADOR_VICTORIAS
            sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
            sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
            sSelect = sSelect & " AND idPruebaUnico = 1"
            sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

            oDtsTabla = New DataTable
            Try
                AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
                AdapterBDLocal.Fill(oDtsTabla)
                AdapterBDLocal.Dispose()
            Catch ex_bd1
                Call WriteLog(ex_bd1.ToString)
                Exit Function
            End Try
            AdapterBDLocal = Nothing

            If oDtsTabla.Rows.Count > 0 Then
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = 0
            End If

            oDtsTabla = Nothing

            sHistorico = sHistorico & " NVIC=" & Chr(34) & Trim(iCont) & Chr(34)

            'JUGADOR_PODIUM
            sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto < 4"
            sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
            sSelect = sSelect & " AND idPruebaUnico = 1"
            sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

            oDtsTabla = New DataTable
            Try
                AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
                AdapterBDLocal.Fill(oDtsTabla)
                AdapterBDLocal.Dispose()
            Catch ex_bd1
                Call WriteLog(ex_bd1.ToString)
                Exit Function
            End Try
            AdapterBDLocal = Nothing

            If oDtsTabla.Rows.Count > 0 Then
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = 0
            End If

            oDtsTabla = Nothing

            sHistorico = sHistorico & " NPOD=" & Chr(34) & Trim(iCont) & Chr(34)

            'JUGADOR_POLES
            sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
            sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
            sSelect = sSelect & " AND idPruebaUnico = 5"
            sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

            oDtsTabla = New DataTable
            Try
                AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
                AdapterBDLocal.Fill(oDtsTabla)
                AdapterBDLocal.Dispose()
            Catch ex_bd1
                Call WriteLog(ex_bd1.ToString)
                Exit Function
            End Try
            AdapterBDLocal = Nothing

            If oDtsTabla.Rows.Count > 0 Then
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = 0
            End If

            oDtsTabla = Nothing

            sHistorico = sHistorico & " NPOL=" & Chr(34) & Trim(iCont) & Chr(34)

            ' One query gives both totals: the sum of Puntos and the number of idPruebaUnico 1
            ' rows, which becomes NGP.
            sSQL = "SELECT IFNULL(SUM(Puntos), 0) AS Puntos, IFNULL(COUNT(idCompe), 0) AS Carreras FROM ClasificacionPruebas"
            sSQL = sSQL & " WHERE idJugador = " & Trim(idJugador)
            sSQL = sSQL & " AND idPruebaUnico = 1"
            sSQL = sSQL & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

            Media = 0

            oDtsTabla = New DataTable
            Try
                AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
                AdapterBDLocal.Fill(oDtsTabla)
                AdapterBDLocal.Dispose()
            Catch ex_bd1
                Call WriteLog(ex_bd1.ToString)
                Exit Function
            End Try
            AdapterBDLocal = Nothing

            If oDtsTabla.Rows.Count > 0 Then
                ' Media holds the summed Puntos, not an average.
                Media = oDtsTabla.Rows(0).Item("Puntos")
                Carreras = oDtsTabla.Rows(0).Item("Carreras")
            Else
                Media = 0
                Carreras = 0
            End If

            oDtsTabla = Nothing

            ' Puntos are held in tenths. A sum of 250 writes NPUN="25" through integer division,
            ' while 255 writes "25.5". Format uses the current culture's decimal separator.
            If Media Mod 10 = 0 Then
                sHistorico = sHistorico & " NPUN=" & Chr(34) & Trim(Media \ 10) & Chr(34)
            Else
                sHistorico = sHistorico & " NPUN=" & Chr(34) & Format((Media / 10), "0.0") & Chr(34)
            End If

            sHistorico = sHistorico & " NGP=" & Chr(34) & Trim(Carreras) & Chr(34)

            PRF_MOTOR_Historico_Jugadores_General = sHistorico

        Catch ex_bd4
            ' A failure here, such as a bad implicit conversion, is logged and the JUG tag is
            ' still written, only without these attributes.
            PRF_MOTOR_Historico_Jugadores_General = ""
            Call WriteLog(ex_bd4.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Returns the team's career attributes NCAM, NCAMPIL, NVIC, NPOD and NPOL for the EQU tag,
    ''' from five queries over the related competition list. There is no outer Try here, so a failed
    ''' conversion propagates to PRF_MOTOR_Generar's handler and ends generation with -3000. A
    ''' logged query failure returns "".
    ''' </summary>
    Private Function PRF_MOTOR_Historico_Equipos_General(ByVal idEquipo As Long) As String

        Dim sSQL, sCOMPEUNICO, sSelect As String
        Dim sHistorico, sModalidesRelacionadas, sCAT As String
        Dim oDtsTabla As DataTable
        Dim AdapterBDLocal As OdbcDataAdapter, iCont As Integer
        Dim ex_bd1 As Exception
        Dim i_cat As Integer

        PRF_MOTOR_Historico_Equipos_General = ""

        sHistorico = ""
        sCOMPEUNICO = ""

        If Datos_Compe.idDeporte = MODALIDAD_FORMULA1_F1 And Datos_Compe.Division < 4 Then
            sModalidesRelacionadas = Datos_Compe.ModalidesRelacionadas
            For i_cat = 1 To 3
                sCAT = GetCampoResultado(sModalidesRelacionadas, "Cat" & Trim(i_cat))
                If sCOMPEUNICO = "" Then
                    sCOMPEUNICO = sCAT
                Else
                    sCOMPEUNICO = sCOMPEUNICO & "," & sCAT
                End If
            Next
        End If

        If Datos_Compe.idDeporte = 11 Then
            sCOMPEUNICO = Trim(Datos_Compe.idCompeUnico)
        End If

        'EQUIPO_CAMPEONATOS
        sSelect = "SELECT COUNT(CLP.Puesto) FROM ClasificacionPruebas CLP WHERE Puesto = 1"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        ' The team title count uses the idPruebaUnico 104 rows at each competition's last round,
        ' up to the current season.
        sSelect = sSelect & " AND idPruebaUnico = 104"
        sSelect = sSelect & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = CLP.idCompe)"
        sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NCAM=" & Chr(34) & Trim(iCont) & Chr(34)


        ' NCAMPIL counts Puesto 1 rows in the idPruebaUnico 101 rows at the last round that carry
        ' this team's idEquipo.
        sSelect = "SELECT COUNT(CLP.Puesto) FROM ClasificacionPruebas CLP " & _
                  " WHERE Puesto = 1"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 101"
        sSelect = sSelect & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = CLP.idCompe)"
        sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & ")  AND Temporada <= " & Trim(Datos_Compe.Temporada) & ")"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NCAMPIL=" & Chr(34) & Trim(iCont) & Chr(34)
        '-------------------------------------------------------------------------------------

        'EQUIPO_VICTORIAS
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 1"
        ' Unlike the two title counts, the victory, podium and pole counts have no Temporada
        ' limit, so every season of the listed idCompeUnico values is included.
        sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & "))"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NVIC=" & Chr(34) & Trim(iCont) & Chr(34)

        'EQUIPO_PODIUM
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto < 4"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 1"
        sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & "))"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NPOD=" & Chr(34) & Trim(iCont) & Chr(34)

        'EQUIPO_POLES
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 5"
        sSQL = sSelect & " AND idCompe IN(SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico IN(" & sCOMPEUNICO & "))"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NPOL=" & Chr(34) & Trim(iCont) & Chr(34)

        PRF_MOTOR_Historico_Equipos_General = sHistorico

    End Function
    ''' <summary>
    ''' Writes one TEM child inside the current CAL element for each earlier season held at the same
    ''' idLoc within the same idCompeUnico and Division. Each child carries the race winner
    ''' (JUG...), the idPruebaUnico 5 leader (JUGP...) and the record fields (JUGVR...). Every
    ''' attribute group is pre-filled with defaults, so all attributes are present even when no row
    ''' is found.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Calendario_TEMP(ByVal idGranPremio As Long, _
                                                   ByVal iEstadio As Long, _
                                                   ByVal iCat As Integer)

        Dim sSQL1, sJUG, sJUGP, sVR, sNoticia, sCampo As String
        Dim iCat_aux As Short
        Dim oDtsTabla, oDtsTabla1 As DataTable
        Dim i_tem, i_clp As Integer, AdapterBDLocal, AdapterBDLocal1 As OdbcDataAdapter, ex_bd, ex_bd1 As Exception

        If Datos_Compe.idDeporte = 11 Then
            ' For idDeporte 11 the competition Division filter is fixed at 1. Otherwise the
            ' category passed in is used.
            iCat_aux = 1
        Else
            iCat_aux = iCat
        End If

        sSQL1 = "SELECT DISTINCT(CAL.idCompe), CAL.Jornada, COM.Temporada FROM Competiciones COM, Calendario CAL"
        sSQL1 = sSQL1 & " WHERE idLoc = " & Trim(idGranPremio)
        sSQL1 = sSQL1 & " AND COM.idCompe = CAL.idCompe"
        sSQL1 = sSQL1 & " AND COM.Temporada <" & Trim(Datos_Compe.Temporada)
        ' With current Temporada T, seasons T-30 through T-1 are searched, newest first.
        sSQL1 = sSQL1 & " AND COM.Temporada >=" & Trim(Datos_Compe.Temporada - 30)
        sSQL1 = sSQL1 & " AND COM.Division =" & Trim(iCat_aux)
        sSQL1 = sSQL1 & " AND COM.idCompeUnico =" & Trim(Datos_Compe.idCompeUnico)
        sSQL1 = sSQL1 & " ORDER By COM.Temporada DESC"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL1, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Sub
        End Try
        AdapterBDLocal = Nothing

        For i_tem = 0 To oDtsTabla.Rows.Count - 1

            ' The defaults are rebuilt for every season so values from the previous season never
            ' leak in. Player and team ids default to "0" for JUG and JUGP but to empty for the
            ' record ids.
            sJUG = " JUG=" & Chr(34) & Chr(34)
            sJUG = sJUG & " EQU=" & Chr(34) & Chr(34)
            sJUG = sJUG & " PAIS=" & Chr(34) & Chr(34)
            sJUG = sJUG & " PACOI=" & Chr(34) & Chr(34)
            sJUG = sJUG & " IDJUG=" & Chr(34) & "0" & Chr(34)
            sJUG = sJUG & " IDEQU=" & Chr(34) & "0" & Chr(34)
            sJUGP = " JUGP=" & Chr(34) & Chr(34)
            sJUGP = sJUGP & " EQUP=" & Chr(34) & Chr(34)
            sJUGP = sJUGP & " PAISP=" & Chr(34) & Chr(34)
            sJUGP = sJUGP & " PACOIP=" & Chr(34) & Chr(34)
            sJUGP = sJUGP & " IDJUGP=" & Chr(34) & "0" & Chr(34)
            sJUGP = sJUGP & " IDEQUP=" & Chr(34) & "0" & Chr(34)
            sVR = " JUGVR=" & Chr(34) & Chr(34)
            sVR = sVR & " EQUVR=" & Chr(34) & Chr(34)
            sVR = sVR & " PAISVR=" & Chr(34) & Chr(34)
            sVR = sVR & " PACOIVR=" & Chr(34) & Chr(34)
            sVR = sVR & " RECORDTPO=" & Chr(34) & Chr(34)
            sVR = sVR & " IDJUGVR=" & Chr(34) & Chr(34)
            sVR = sVR & " IDEQUVR=" & Chr(34) & Chr(34)

            sSQL1 = "SELECT CLP.idJugador, CLP.idEquipo, CLP.idPruebaUnico, JUG.nbJugador, JUG.Pais, PAI.PaisINT AS PaisCOI, IFNULL(EQU.nbEquipo,'') AS nbEquipo"
            sSQL1 = sSQL1 & ", IFNULL(NOC.Noticia, '') as Noticia"
            sSQL1 = sSQL1 & " FROM  Jugadores JUG, Paises PAI, ClasificacionPruebas CLP"
            sSQL1 = sSQL1 & " LEFT OUTER  JOIN Equipos AS EQU ON  EQU.idEquipo = CLP.idEquipo"
            ' The record text comes from the Noticias row with idSeccion
            ' INFO_ADICIONAL_VUELTA_RAPIDA, matched by season (idRevision), category (Prioridad,
            ' using the unadjusted iCat), stadium (idAccion) and HoraCreacion '1'. The join does
            ' not reference CLP, so the same Noticia is attached to both result rows.
            sSQL1 = sSQL1 & " LEFT OUTER  JOIN Noticias AS NOC ON  NOC.idSeccion = " & Trim(INFO_ADICIONAL_VUELTA_RAPIDA)
            sSQL1 = sSQL1 & " AND NOC.idRevision = " & Trim(oDtsTabla.Rows(i_tem).Item("Temporada"))
            sSQL1 = sSQL1 & " AND NOC.Prioridad = " & Trim(iCat)
            sSQL1 = sSQL1 & " AND NOC.idAccion = " & Trim(iEstadio)
            sSQL1 = sSQL1 & " AND NOC.HoraCreacion = '1'"
            sSQL1 = sSQL1 & " WHERE CLP.idCompe = " & Trim(oDtsTabla.Rows(i_tem).Item("idCompe"))
            sSQL1 = sSQL1 & " AND Jornada = " & Trim(oDtsTabla.Rows(i_tem).Item("Jornada"))
            ' The race and idPruebaUnico 5 rows with Puesto 1 are read in one query and split by
            ' the Select Case below.
            sSQL1 = sSQL1 & " AND (idPruebaUnico = 1 OR idPruebaUnico = 5)"
            sSQL1 = sSQL1 & " AND Puesto = 1"
            sSQL1 = sSQL1 & " AND CLP.idJugador = JUG.idJugador"
            sSQL1 = sSQL1 & " AND JUG.Pais = PAI.Pais"

            ' The shared sLinea is reused here. The caller wrote the CAL opening tag before
            ' calling, so overwriting the buffer does not affect that tag.
            sLinea = "<TEM ID=" & Chr(34) & Trim(oDtsTabla.Rows(i_tem).Item("Temporada")) & Chr(34)
            oDtsTabla1 = New DataTable
            Try
                AdapterBDLocal1 = New OdbcDataAdapter(sSQL1, odbcMysql)
                AdapterBDLocal1.Fill(oDtsTabla1)
                AdapterBDLocal1.Dispose()
            Catch ex_bd1
                Call WriteLog(ex_bd1.ToString)
                ' A failed query exits the whole routine, so the remaining seasons of this CAL are
                ' not written. The caller still writes </CAL>.
                Exit Sub
            End Try
            AdapterBDLocal1 = Nothing

            For i_clp = 0 To oDtsTabla1.Rows.Count - 1
                Select Case oDtsTabla1.Rows(i_clp).Item("idPruebaUnico")

                    Case 1
                        sJUG = " JUG=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla1.Rows(i_clp).Item("nbJugador"))) & Chr(34)
                        sJUG = sJUG & " EQU=" & Chr(34) & ANSI_To_UTF8(UCase(Trim(oDtsTabla1.Rows(i_clp).Item("nbEquipo")))) & Chr(34)
                        sJUG = sJUG & " PAIS=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla1.Rows(i_clp).Item("Pais"))) & Chr(34)
                        sJUG = sJUG & " PACOI=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla1.Rows(i_clp).Item("PaisCOI"))) & Chr(34)
                        sJUG = sJUG & " IDJUG=" & Chr(34) & Trim(oDtsTabla1.Rows(i_clp).Item("idJugador")) & Chr(34)
                        sJUG = sJUG & " IDEQU=" & Chr(34) & Trim(oDtsTabla1.Rows(i_clp).Item("idEquipo")) & Chr(34)

                        ' Noticia is a keyed text from which GetCampoResultado pulls each field by
                        ' name. The record attributes are filled only in the winner case, so a
                        ' season with no winner row keeps the empty record defaults.
                        sNoticia = oDtsTabla1.Rows(i_clp).Item("Noticia")

                        sCampo = GetCampoResultado(sNoticia, "Jugador")
                        sVR = " JUGVR=" & Chr(34) & ANSI_To_UTF8(sCampo) & Chr(34)
                        sCampo = GetCampoResultado(sNoticia, "Equipo")
                        sVR = sVR & " EQUVR=" & Chr(34) & ANSI_To_UTF8(UCase(sCampo)) & Chr(34)
                        sCampo = GetCampoResultado(sNoticia, "Pais")
                        sVR = sVR & " PAISVR=" & Chr(34) & ANSI_To_UTF8(UCase(sCampo)) & Chr(34)
                        sCampo = GetCampoResultado(sNoticia, "PaisCOI")
                        sVR = sVR & " PACOIVR=" & Chr(34) & sCampo & Chr(34)
                        sCampo = GetCampoResultado(sNoticia, "Tiempo")
                        sVR = sVR & " RECORDTPO=" & Chr(34) & ANSI_To_UTF8(UCase(sCampo)) & Chr(34)
                        sCampo = GetCampoResultado(sNoticia, "NidJugador")
                        sVR = sVR & " IDJUGVR=" & Chr(34) & Trim(sCampo) & Chr(34)
                        sCampo = GetCampoResultado(sNoticia, "NidEquipo")
                        sVR = sVR & " IDEQUVR=" & Chr(34) & Trim(sCampo) & Chr(34)

                    Case 5
                        sJUGP = " JUGP=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla1.Rows(i_clp).Item("nbJugador"))) & Chr(34)
                        sJUGP = sJUGP & " EQUP=" & Chr(34) & ANSI_To_UTF8(UCase(Trim(oDtsTabla1.Rows(i_clp).Item("nbEquipo")))) & Chr(34)
                        sJUGP = sJUGP & " PAISP=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla1.Rows(i_clp).Item("Pais"))) & Chr(34)
                        sJUGP = sJUGP & " PACOIP=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla1.Rows(i_clp).Item("PaisCOI"))) & Chr(34)
                        sJUGP = sJUGP & " IDJUGP=" & Chr(34) & Trim(oDtsTabla1.Rows(i_clp).Item("idJugador")) & Chr(34)
                        sJUGP = sJUGP & " IDEQUP=" & Chr(34) & Trim(oDtsTabla1.Rows(i_clp).Item("idEquipo")) & Chr(34)
                End Select
            Next
            oDtsTabla1 = Nothing

            sLinea = sLinea & sJUG & sJUGP & sVR
            sLinea = sLinea & "></TEM>"
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)
        Next

        oDtsTabla = Nothing

    End Sub
    ''' <summary>
    ''' Returns the circuit attribute string for a CAL tag. It reads the stadium row together with
    ''' its INFO_ADICIONAL_CIRCUITOS Noticia for the category, whose keyed text supplies curve,
    ''' direction, lap, speed and record fields. It then appends the attributes from
    ''' PRF_MOTOR_Datos_ExtraCircuitos. Its own local sLinea keeps the caller's buffer untouched.
    ''' </summary>
    Private Function PRF_MOTOR_Datos_Circuitos(ByVal iEstadio As Long, ByVal iCat As Integer) As String

        Dim sPath As String
        Dim sLinea As String
        Dim sMAPA, sSQL As String
        Dim oDtsTabla As DataTable
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        PRF_MOTOR_Datos_Circuitos = ""

        sSQL = "SELECT EST.Localidad, EST.Capacidad, EST.idEstadio, EST.nbEstadio, EST.Pais, EST.Largo, EST.Ancho, PAI.PaisINT"
        sSQL = sSQL & ", IFNULL(NOC.Noticia,'') AS Noticia, IFNULL(NOC.Titulo, '0') AS Titulo, IFNULL(NOC.Subtitulo, '0') AS Subtitulo FROM Estadios EST, Paises PAI"
        ' The Noticias conditions sit in the ON clause, so a circuit without a matching Noticia
        ' still returns the stadium row, with Noticia '' and Titulo and Subtitulo '0'. The comma
        ' join to Paises is inner, so a stadium whose Pais is missing from Paises returns no row.
        sSQL = sSQL & " LEFT OUTER JOIN Noticias NOC ON NOC.idAccion = " & Trim(iEstadio)
        sSQL = sSQL & " AND NOC.Prioridad = " & Trim(iCat)
        sSQL = sSQL & " AND NOC.idSeccion = " & Trim(INFO_ADICIONAL_CIRCUITOS)
        sSQL = sSQL & " WHERE idEstadio = " & Trim(iEstadio)
        sSQL = sSQL & " AND EST.Pais = PAI.Pais"

        sLinea = ""

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        ' Only the first row is used if several Noticias rows match.
        If oDtsTabla.Rows.Count > 0 Then
            sLinea = sLinea & " CIU=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla.Rows(0).Item("Localidad"))) & Chr(34)
            sLinea = sLinea & " CAP=" & Chr(34) & Trim(oDtsTabla.Rows(0).Item("Capacidad")) & Chr(34)
            sLinea = sLinea & " NIDEST=" & Chr(34) & Trim(oDtsTabla.Rows(0).Item("idEstadio")) & Chr(34)
            sLinea = sLinea & " NOMEST=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla.Rows(0).Item("nbEstadio"))) & Chr(34)
            sLinea = sLinea & " PAIS=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla.Rows(0).Item("Pais"))) & Chr(34)
            sLinea = sLinea & " PACOI=" & Chr(34) & ANSI_To_UTF8(Trim(oDtsTabla.Rows(0).Item("PaisINT"))) & Chr(34)

            sMAPA = oDtsTabla.Rows(0).Item("Noticia")

            sPath = GetCampoResultado(sMAPA, "Curvas")
            sLinea = sLinea & " CUR=" & Chr(34) & sPath & Chr(34)

            sPath = GetCampoResultado(sMAPA, "CurvasDcha")
            sLinea = sLinea & " CURD=" & Chr(34) & sPath & Chr(34)

            sPath = GetCampoResultado(sMAPA, "CurvasIzda")
            sLinea = sLinea & " CURI=" & Chr(34) & sPath & Chr(34)

            sPath = GetCampoResultado(sMAPA, "Direccion")
            sLinea = sLinea & " DIR=" & Chr(34) & sPath & Chr(34)

            sLinea = sLinea & " LON=" & Chr(34) & Trim(oDtsTabla.Rows(0).Item("Largo")) & Chr(34)

            sPath = GetCampoResultado(sMAPA, "Vueltas")
            sLinea = sLinea & " VUE=" & Chr(34) & sPath & Chr(34)

            sPath = GetCampoResultado(sMAPA, "VelocidadMax")
            sLinea = sLinea & " VEL=" & Chr(34) & Trim(sPath) & Chr(34)

            sPath = GetCampoResultado(sMAPA, "RecordAño")
            sLinea = sLinea & " RECORDTEM=" & Chr(34) & sPath & Chr(34)

            sPath = GetCampoResultado(sMAPA, "RecordPiloto")
            sLinea = sLinea & " RECORDPIL=" & Chr(34) & sPath & Chr(34)

            sPath = GetCampoResultado(sMAPA, "RecordEquipo")
            sLinea = sLinea & " RECORDEQU=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)

            sPath = GetCampoResultado(sMAPA, "RecordTiempo")
            sLinea = sLinea & " RECORDTPO=" & Chr(34) & sPath & Chr(34)

            ' The record driver and team ids come from Titulo and Subtitulo, not from the keyed
            ' text.
            sLinea = sLinea & " RECORDNIDPIL=" & Chr(34) & Trim(oDtsTabla.Rows(0).Item("Titulo")) & Chr(34)
            sLinea = sLinea & " RECORDNIDEQU=" & Chr(34) & Trim(oDtsTabla.Rows(0).Item("Subtitulo")) & Chr(34)

            sPath = GetCampoResultado(sMAPA, "RectaMasLarga")
            sLinea = sLinea & " RECTAML=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " ANCH=" & Chr(34) & Trim(oDtsTabla.Rows(0).Item("Ancho")) & Chr(34)

        Else
            ' Without a stadium row the record attributes are still written, empty, with ids "0".
            ' CIU, CAP, NIDEST, NOMEST, PAIS and PACOI are left out in this branch.
            sPath = ""
            sLinea = sLinea & " CUR=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " CURD=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " CURI=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " DIR=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " LON=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " VUE=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " VEL=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " RECORDTEM=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " RECORDPIL=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " RECORDEQU=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " RECORDTPO=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " RECORDNIDPIL=" & Chr(34) & "0" & Chr(34)
            sLinea = sLinea & " RECORDNIDEQU=" & Chr(34) & "0" & Chr(34)
            sLinea = sLinea & " RECTAML=" & Chr(34) & sPath & Chr(34)
            sLinea = sLinea & " ANCH=" & Chr(34) & sPath & Chr(34)

        End If

        oDtsTabla = Nothing

        ' The extra record attributes are appended in both branches. A query error earlier exits
        ' with "", and the CAL tag then has no circuit attributes.
        sLinea = sLinea & PRF_MOTOR_Datos_ExtraCircuitos(iEstadio, iCat)

        PRF_MOTOR_Datos_Circuitos = sLinea

    End Function
    ''' <summary>
    ''' Returns 18 record attributes (VRAPIDA..., POLE..., VMAX...) for a stadium and category. They
    ''' are built from three INFO_ADICIONAL_VUELTA_RAPIDA Noticias rows read in one query, each
    ''' keyed text providing Temporada, Jugador, Equipo, Tiempo, NidJugador and NidEquipo.
    ''' </summary>
    Private Function PRF_MOTOR_Datos_ExtraCircuitos(ByVal iEstadio As Long, ByVal iCat As Integer) As String

        Dim sPath, sPole, sMAXIMA, sSQL As String
        Dim sLinea As String
        Dim oDtsTabla As DataTable
        Dim AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        PRF_MOTOR_Datos_ExtraCircuitos = ""

        ' The base row NOC is the earliest Noticia with HoraCreacion '1' for this stadium and
        ' category. NO1 is the earliest with '3' and NO2 the latest with '4'. Because NOC is in
        ' FROM and WHERE, a missing base row gives no result at all. Missing NO1 or NO2 rows only
        ' blank their own columns through IFNULL.
        sSQL = "SELECT IFNULL(NOC.FechaCreacion, '') AS TVRAPIDA, " & _
               " IFNULL(NOC.Noticia, '') AS NoticiaVR," & _
               " IFNULL(NO1.FechaCreacion,'') AS TPOLE, IFNULL(NO1.Noticia, '') AS NoticiaPO," & _
               " IFNULL(NO2.FechaCreacion,'') AS VMAX, IFNULL(NO2.Noticia, '') AS NoticiaVM" & _
               " FROM Noticias NOC" & _
               " LEFT OUTER JOIN Noticias AS NO1 ON " & _
               " NO1.FechaCreacion = ("
        sSQL = sSQL & "SELECT MIN(FechaCreacion) FROM Noticias WHERE idSeccion = " & Trim(INFO_ADICIONAL_VUELTA_RAPIDA)
        sSQL = sSQL & " AND idAccion = " & Trim(iEstadio)
        sSQL = sSQL & " AND Prioridad = " & Trim(iCat)
        sSQL = sSQL & " AND HoraCreacion = '3'"
        sSQL = sSQL & ")"
        sSQL = sSQL & " AND NO1.idAccion = " & Trim(iEstadio)
        ' NO1 and NO2 are joined on the FechaCreacion value found by their subquery, together with
        ' idAccion and a non-zero idRevision.
        sSQL = sSQL & " AND NO1.idRevision <> 0" & _
               " LEFT OUTER JOIN Noticias AS NO2 ON " & _
               " NO2.FechaCreacion = ("
        sSQL = sSQL & "SELECT MAX(FechaCreacion) FROM Noticias WHERE idSeccion = " & Trim(INFO_ADICIONAL_VUELTA_RAPIDA)
        sSQL = sSQL & " AND idAccion = " & Trim(iEstadio)
        sSQL = sSQL & " AND Prioridad = " & Trim(iCat)
        sSQL = sSQL & " AND HoraCreacion = '4'"
        sSQL = sSQL & ")"
        sSQL = sSQL & " AND NO2.idAccion = " & Trim(iEstadio)
        sSQL = sSQL & " AND NO2.idRevision <> 0" & _
               " WHERE  NOC.idSeccion = " & Trim(INFO_ADICIONAL_VUELTA_RAPIDA)
        sSQL = sSQL & " AND NOC.FechaCreacion = ("
        sSQL = sSQL & "SELECT MIN(FechaCreacion) FROM Noticias WHERE idSeccion = " & Trim(INFO_ADICIONAL_VUELTA_RAPIDA)
        sSQL = sSQL & " AND idAccion = " & Trim(iEstadio)
        sSQL = sSQL & " AND Prioridad = " & Trim(iCat)
        sSQL = sSQL & " AND HoraCreacion = '1'"
        sSQL = sSQL & ")"
        sSQL = sSQL & " AND NOC.idAccion = " & Trim(iEstadio)
        sSQL = sSQL & " AND NOC.idRevision <> 0"

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        sLinea = ""

        ' Only the first row is read, one keyed text per record group.
        If oDtsTabla.Rows.Count > 0 Then
            Dim VR As String

            VR = Trim(oDtsTabla.Rows(0).Item("NoticiaVR"))


            sPath = GetCampoResultado(VR, "Temporada")
            sLinea = sLinea & " VRAPIDATEM=" & Chr(34) & Trim(sPath) & Chr(34)
            sPath = GetCampoResultado(VR, "Jugador")
            sLinea = sLinea & " VRAPIDAPIL=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(VR, "Equipo")
            sLinea = sLinea & " VRAPIDAEQU=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(VR, "Tiempo")
            sLinea = sLinea & " VRAPIDATPO=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(VR, "NidJugador")
            sLinea = sLinea & " VRAPIDAIDPIL=" & Chr(34) & Trim(sPath) & Chr(34)
            sPath = GetCampoResultado(VR, "NidEquipo")
            sLinea = sLinea & " VRAPIDAIDEQU=" & Chr(34) & Trim(sPath) & Chr(34)
            '------------------------------------------------------------------------

            sPole = Trim(oDtsTabla.Rows(0).Item("NoticiaPO"))


            sPath = GetCampoResultado(sPole, "Temporada")
            sLinea = sLinea & " POLETEM=" & Chr(34) & sPath & Chr(34)
            sPath = GetCampoResultado(sPole, "Jugador")
            sLinea = sLinea & " POLEPIL=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(sPole, "Equipo")
            sLinea = sLinea & " POLEEQU=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(sPole, "Tiempo")
            sLinea = sLinea & " POLETPO=" & Chr(34) & Trim(sPath) & Chr(34)
            sPath = GetCampoResultado(sPole, "NidJugador")
            sLinea = sLinea & " POLENIDPIL=" & Chr(34) & Trim(sPath) & Chr(34)
            sPath = GetCampoResultado(sPole, "NidEquipo")
            sLinea = sLinea & " POLENIDEQU=" & Chr(34) & Trim(sPath) & Chr(34)
            '------------------------------------------------------------------------

            sMAXIMA = Trim(oDtsTabla.Rows(0).Item("NoticiaVM"))

            sPath = GetCampoResultado(sMAXIMA, "Temporada")
            sLinea = sLinea & " VMAXTEM=" & Chr(34) & Trim(sPath) & Chr(34)
            sPath = GetCampoResultado(sMAXIMA, "Jugador")
            sLinea = sLinea & " VMAXPIL=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(sMAXIMA, "Equipo")
            sLinea = sLinea & " VMAXEQU=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(sMAXIMA, "Tiempo")
            sLinea = sLinea & " VMAXTPO=" & Chr(34) & ANSI_To_UTF8(sPath) & Chr(34)
            sPath = GetCampoResultado(sMAXIMA, "NidJugador")
            sLinea = sLinea & " VMAXIDPIL=" & Chr(34) & Trim(sPath) & Chr(34)
            sPath = GetCampoResultado(sMAXIMA, "NidEquipo")
            sLinea = sLinea & " VMAXNIDEQU=" & Chr(34) & Trim(sPath) & Chr(34)

        Else

            ' With no base row all 18 attributes are still written, empty, so the CAL tag keeps a
            ' fixed attribute set.
            sLinea = sLinea & " VRAPIDATEM=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VRAPIDAPIL=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VRAPIDAEQU=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VRAPIDATPO=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VRAPIDAIDPIL=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VRAPIDAIDEQU=" & Chr(34) & Chr(34)
            sLinea = sLinea & " POLETEM=" & Chr(34) & Chr(34)
            sLinea = sLinea & " POLEPIL=" & Chr(34) & Chr(34)
            sLinea = sLinea & " POLEEQU=" & Chr(34) & Chr(34)
            sLinea = sLinea & " POLETPO=" & Chr(34) & Chr(34)
            sLinea = sLinea & " POLENIDPIL=" & Chr(34) & Chr(34)
            sLinea = sLinea & " POLENIDEQU=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VMAXTEM=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VMAXPIL=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VMAXEQU=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VMAXTPO=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VMAXIDPIL=" & Chr(34) & Chr(34)
            sLinea = sLinea & " VMAXNIDEQU=" & Chr(34) & Chr(34)
        End If


        oDtsTabla = Nothing

        PRF_MOTOR_Datos_ExtraCircuitos = sLinea

    End Function
    ''' <summary>
    ''' Writes the DG line with the competition, round, file name and timestamp. It also resets and
    ''' fills strDatosEnvio with the same identifiers. Both depend on sFichero_XML, which
    ''' PRF_MOTOR_Generar sets before calling, and on Datos_JOR.idJor set by
    ''' PRF_MOTOR_Sacar_datos_Jornada.
    ''' </summary>
    Private Sub PRF_MOTOR_Seccion_Datos_Generales()

        ' idCompe is padded to four digits, so 123 gives "0123", and idJor to two, so 7 gives
        ' "07". Longer values are written in full.
        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " JOR=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idJor) & Chr(34)

        sLinea = sLinea & " TCOM=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoCompe)) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(CStr(Datos_Compe.idDeporte)) & Chr(34)

        ' FN and FG both carry the bare file name, without folder.
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        ' TS is the local clock as yyyyMMddHHmmss with each part zero-padded. For example, 9:05:03
        ' in the morning ends the value in 090503.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year) & String.Format("{0:00}", dtAhora.Month) & _
                        String.Format("{0:00}", dtAhora.Day) & String.Format("{0:00}", dtAhora.Hour) & _
                        String.Format("{0:00}", dtAhora.Minute) & String.Format("{0:00}", dtAhora.Second) & Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(CStr(Datos_Compe.Temporada)) & Chr(34)

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(Chr(9) & sLinea)


        ' strDatosEnvio is filled while the file is being written, so it is set before
        ' PRF_MOTOR_Generar reaches SalvarFicheroAEnviar. idLoc, idVis and idTabla are zeroed and
        ' the Valde fields emptied.
        ResetStrArchivoEnviar()
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.idTabla = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        strDatosEnvio.ValdeGameId = ""
        strDatosEnvio.ValdeMatchDay = ""

    End Sub
    ''' <summary>
    ''' Copies the requested round from Datos_Param into Datos_JOR and always returns 0.
    ''' </summary>
    Private Function PRF_MOTOR_Sacar_datos_Jornada() As Short

        Dim Ret As Short

        Ret = 0

        Datos_JOR.idJor = Datos_Param.idJor

        PRF_MOTOR_Sacar_datos_Jornada = Ret

    End Function
    ''' <summary>
    ''' Returns the driver's Puesto in the idPruebaUnico 101 rows of a competition, at the given
    ''' round or, for round 0, at the competition's last Calendario round. The result is -1 when no
    ''' row matches or the query fails. Only the first row is read.
    ''' </summary>
    Public Function GetPosicionJornadaPiloto(ByVal idCompe As Integer, _
                                    ByVal Jornada As Integer, _
                                    ByVal idJugador As Integer) As Integer

        Dim oDtsTabla As DataTable
        Dim sSQL As String
        Dim iPuesto As Integer, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        GetPosicionJornadaPiloto = -1

        iPuesto = -1

        sSQL = "SELECT Puesto FROM ClasificacionPruebas WHERE idCompe = " & Trim(idCompe)
        sSQL = sSQL & " AND idPruebaUnico = 101"
        sSQL = sSQL & " AND idJugador = " & Trim(idJugador)
        If Jornada = 0 Then
            sSQL = sSQL & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & ")"
        Else
            sSQL = sSQL & " AND Jornada = " & Trim(Jornada)
        End If

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iPuesto = oDtsTabla.Rows(0).Item("Puesto")
        End If

        oDtsTabla = Nothing

        GetPosicionJornadaPiloto = iPuesto

    End Function
    ''' <summary>
    ''' Same lookup as GetPosicionJornadaPiloto but for a team, using its idPruebaUnico 104 row. The
    ''' result is -1 when there is no row or the query fails.
    ''' </summary>
    Public Function GetPosicionJornadaEquipo(ByVal idCompe As Integer, _
                                    ByVal Jornada As Integer, _
                                    ByVal idEquipo As Integer) As Integer

        Dim oDtsTabla As DataTable
        Dim sSQL As String
        Dim iPuesto As Integer, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        GetPosicionJornadaEquipo = -1

        iPuesto = -1

        sSQL = "SELECT Puesto FROM ClasificacionPruebas WHERE idCompe = " & Trim(idCompe)
        sSQL = sSQL & " AND idPruebaUnico = 104"
        sSQL = sSQL & " AND idEquipo = " & Trim(idEquipo)
        If Jornada = 0 Then
            sSQL = sSQL & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & ")"
        Else
            sSQL = sSQL & " AND Jornada = " & Trim(Jornada)
        End If

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iPuesto = oDtsTabla.Rows(0).Item("Puesto")
        End If

        oDtsTabla = Nothing

        GetPosicionJornadaEquipo = iPuesto

    End Function
    ''' <summary>
    ''' Returns the best, lowest, idPruebaUnico 101 position among the team's drivers at the given
    ''' round, or at the last Calendario round for round 0. MIN always yields one row, NULL when no
    ''' driver matches, and that becomes 0. -1 comes back only when the query fails, so callers can
    ''' tell no driver apart from an error.
    ''' </summary>
    Public Function GetPosicionPilotoEquipoMasAlta(ByVal idCompe As Integer, _
                                    ByVal Jornada As Integer, _
                                    ByVal idEquipo As Integer) As Integer

        Dim oDtsTabla As DataTable
        Dim sSQL As String
        Dim iPuesto As Integer, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        GetPosicionPilotoEquipoMasAlta = -1

        iPuesto = -1

        sSQL = "SELECT MIN(Puesto) FROM ClasificacionPruebas WHERE idCompe = " & Trim(idCompe)
        sSQL = sSQL & " AND idPruebaUnico = 101"
        sSQL = sSQL & " AND idEquipo = " & Trim(idEquipo)
        If Jornada = 0 Then
            sSQL = sSQL & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & ")"
        Else
            sSQL = sSQL & " AND Jornada = " & Trim(Jornada)
        End If

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            If Not IsDBNull(oDtsTabla.Rows(0).Item(0)) Then
                iPuesto = oDtsTabla.Rows(0).Item(0)
            Else
                iPuesto = 0
            End If

        Else
            iPuesto = 0
        End If

        oDtsTabla = Nothing

        GetPosicionPilotoEquipoMasAlta = iPuesto

    End Function
    ''' <summary>
    ''' Returns the idEquipo of the driver's idPruebaUnico 101 row at the given round, or the last
    ''' round for 0, and sets the ByRef nbEquipo to the trimmed team name. With no row or a failed
    ''' query the result is -1 and nbEquipo is "". The inner join to Equipos drops rows whose team
    ''' has no Equipos entry.
    ''' </summary>
    Public Function GetEquipoPilotoJornada(ByVal idCompe As Integer, _
                                    ByVal Jornada As Integer, _
                                    ByVal idJugador As Integer, _
                                    ByRef nbEquipo As String) As Integer

        Dim oDtsTabla As DataTable
        Dim sSQL As String
        Dim idEquipo As Integer, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception

        nbEquipo = ""
        GetEquipoPilotoJornada = -1

        idEquipo = -1

        sSQL = "SELECT CLP.idEquipo, EQU.nbEquipo FROM ClasificacionPruebas CLP, Equipos EQU WHERE idCompe = " & Trim(idCompe)
        sSQL = sSQL & " AND idPruebaUnico = 101"
        sSQL = sSQL & " AND idJugador = " & Trim(idJugador)
        sSQL = sSQL & " AND CLP.idEquipo = EQU.idEquipo"
        If Jornada = 0 Then
            sSQL = sSQL & " AND Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & ")"
        Else
            sSQL = sSQL & " AND Jornada = " & Trim(Jornada)
        End If

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            idEquipo = oDtsTabla.Rows(0).Item("idEquipo")
            nbEquipo = Trim(oDtsTabla.Rows(0).Item("nbEquipo"))
        End If

        oDtsTabla = Nothing

        GetEquipoPilotoJornada = idEquipo

    End Function
    ''' <summary>
    ''' Returns NVIC, NPOD, NPOL, NPUN and NGP for one driver in one competition, each counted by
    ''' its own query over ClasificacionPruebas. A logged query failure returns "", which the caller
    ''' appends as nothing.
    ''' </summary>
    Private Function PRF_MOTOR_Historico_Jugadores_Datos_Temporada(ByVal idCompe As Integer, _
                                                                   ByVal idTemporada As Long, _
                                                                   ByVal idJugador As Long) As String

        Dim sSQL, sSelect As String
        Dim sHistorico As String
        Dim oDtsTabla As DataTable
        Dim AdapterBDLocal As OdbcDataAdapter, iCont As Integer
        Dim ex_bd, ex_bd1, ex_bd2, ex_bd3, ex_bd4 As Exception, Carreras As Integer

        PRF_MOTOR_Historico_Jugadores_Datos_Temporada = ""

        sHistorico = ""

        'JUGADOR_VICTORIAS
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
        sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
        sSelect = sSelect & " AND idPruebaUnico = 1"
        sSQL = sSelect & " AND idCompe  = " & Trim(idCompe)

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            If Not IsDBNull(oDtsTabla.Rows(0).Item(0)) Then
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = 0
            End If
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NVIC=" & Chr(34) & Trim(iCont) & Chr(34)

        'JUGADOR_PODIUM
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto < 4"
        sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
        sSelect = sSelect & " AND idPruebaUnico = 1"
        sSQL = sSelect & " AND idCompe  = " & Trim(idCompe)

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            If Not IsDBNull(oDtsTabla.Rows(0).Item(0)) Then
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = 0
            End If
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NPOD=" & Chr(34) & Trim(iCont) & Chr(34)

        'JUGADOR_POLES
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
        sSelect = sSelect & " AND idJugador = " & Trim(idJugador)
        sSelect = sSelect & " AND idPruebaUnico = 5"
        sSQL = sSelect & " AND idCompe  = " & Trim(idCompe)

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd2
            Call WriteLog(ex_bd2.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            If Not IsDBNull(oDtsTabla.Rows(0).Item(0)) Then
                iCont = oDtsTabla.Rows(0).Item(0)
            Else
                iCont = oDtsTabla.Rows(0).Item(0)
            End If
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NPOL=" & Chr(34) & Trim(iCont) & Chr(34)

        ' SUM is NULL when the driver has no idPruebaUnico 1 rows, and then both points and races
        ' become 0. Points are in tenths here too: 180 gives NPUN="18" and 185 gives "18.5".
        sSQL = "SELECT SUM(Puntos), COUNT(*) FROM ClasificacionPruebas"
        sSQL = sSQL & " WHERE idJugador = " & Trim(idJugador)
        sSQL = sSQL & " AND idPruebaUnico = 1"
        sSQL = sSQL & " AND idCompe  = " & Trim(idCompe)


        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd3
            Call WriteLog(ex_bd3.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        Try
            If oDtsTabla.Rows.Count > 0 Then
                If Not IsDBNull(oDtsTabla.Rows(0).Item(0)) Then
                    iCont = oDtsTabla.Rows(0).Item(0)
                    Carreras = oDtsTabla.Rows(0).Item(1)
                Else
                    iCont = 0
                    Carreras = 0
                End If
            Else
                iCont = 0
                Carreras = 0
            End If
        Catch ex_bd4
            Call WriteLog(ex_bd4.ToString)
        End Try

        oDtsTabla = Nothing

        If iCont Mod 10 = 0 Then
            sHistorico = sHistorico & " NPUN=" & Chr(34) & Trim(iCont \ 10) & Chr(34)
        Else
            sHistorico = sHistorico & " NPUN=" & Chr(34) & Format((iCont / 10), "0.0") & Chr(34)
        End If

        sHistorico = sHistorico & " NGP=" & Chr(34) & Trim(Carreras) & Chr(34)

        PRF_MOTOR_Historico_Jugadores_Datos_Temporada = sHistorico

    End Function
    ''' <summary>
    ''' Returns NVIC, NPOD and NPOL for one team in one competition. Each count is limited to idClf
    ''' 1 rows, as in the current-season team query. No points or race count is produced for teams.
    ''' A logged query failure returns "".
    ''' </summary>
    Private Function PRF_MOTOR_Historico_Equipos_Datos_Temporada(ByVal idCompe As Integer, _
                                                                   ByVal idTemporada As Long, _
                                                                   ByVal idEquipo As Long) As String

        Dim sSQL, sSelect As String
        Dim sHistorico As String
        Dim oDtsTabla As DataTable
        Dim AdapterBDLocal As OdbcDataAdapter, iCont As Integer
        Dim ex_bd, ex_bd1, ex_bd2 As Exception

        sHistorico = ""

        ' result default return value
        PRF_MOTOR_Historico_Equipos_Datos_Temporada = ""

        'EQUIPO_VICTORIAS
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 1"
        sSelect = sSelect & "   AND idClf   = 1"
        sSQL = sSelect & " AND idCompe = " & Trim(idCompe)

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd1
            Call WriteLog(ex_bd1.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NVIC=" & Chr(34) & Trim(iCont) & Chr(34)

        'EQUIPO_PODIUM

        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto < 4"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 1"
        sSelect = sSelect & "   AND idClf   = 1"
        sSQL = sSelect & " AND idCompe = " & Trim(idCompe)

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd
            Call WriteLog(ex_bd.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NPOD=" & Chr(34) & Trim(iCont) & Chr(34)

        'EQUIPO_POLES
        sSelect = "SELECT COUNT(*) FROM ClasificacionPruebas WHERE Puesto = 1"
        sSelect = sSelect & " AND idEquipo = " & Trim(idEquipo)
        sSelect = sSelect & " AND idPruebaUnico = 5"
        sSelect = sSelect & "   AND idClf   = 1"
        sSQL = sSelect & " AND idCompe = " & Trim(idCompe)

        oDtsTabla = New DataTable
        Try
            AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
            AdapterBDLocal.Fill(oDtsTabla)
            AdapterBDLocal.Dispose()
        Catch ex_bd2
            Call WriteLog(ex_bd2.ToString)
            Exit Function
        End Try
        AdapterBDLocal = Nothing

        If oDtsTabla.Rows.Count > 0 Then
            iCont = oDtsTabla.Rows(0).Item(0)
        Else
            iCont = 0
        End If

        oDtsTabla = Nothing

        sHistorico = sHistorico & " NPOL=" & Chr(34) & Trim(iCont) & Chr(34)

        PRF_MOTOR_Historico_Equipos_Datos_Temporada = sHistorico

    End Function
    ''' <summary>
    ''' Returns, as text, the team's idPruebaUnico 104 Puesto at the competition's last Calendario
    ''' round. It also sets the ByRef PtoPiloto to the best idPruebaUnico 101 position among the
    ''' team's drivers at that round. Both values are "" when no row is found or any error occurs.
    ''' </summary>
    Public Function GetPosicionEquipo_y_PilotoEquipoMasAlta(ByVal idCompe As Integer, _
                                    ByVal idEquipo As Integer, ByRef PtoPiloto As String) As String

        Dim oDtsTabla As DataTable
        Dim sSQL As String, AdapterBDLocal As OdbcDataAdapter, ex_bd As Exception
        Dim iPuesto As String

        ' result default values
        PtoPiloto = ""
        GetPosicionEquipo_y_PilotoEquipoMasAlta = ""

        iPuesto = ""

        Try

            ' The drivers are joined by round and team, and MIN picks the lowest Puesto among
            ' them. Missing values come back through IFNULL as empty strings.
            sSQL = "SELECT IFNULL(CLP.Puesto, '') as Puesto, IFNULL(MIN(CL1.Puesto), '') AS PtoPiloto"
            sSQL = sSQL & " FROM ClasificacionPruebas CLP"
            sSQL = sSQL & " LEFT OUTER JOIN ClasificacionPruebas CL1"
            sSQL = sSQL & " ON CL1.idCompe = " & Trim(idCompe)
            sSQL = sSQL & " AND CL1.idPruebaUnico = 101"
            sSQL = sSQL & " AND CL1.Jornada = CLP.Jornada"
            sSQL = sSQL & " AND CL1.idEquipo = " & Trim(idEquipo)
            sSQL = sSQL & " WHERE CLP.idCompe = " & Trim(idCompe)
            sSQL = sSQL & " AND CLP.idPruebaUnico = 104"
            sSQL = sSQL & " AND CLP.idEquipo = " & Trim(idEquipo)
            sSQL = sSQL & " AND CLP.Jornada = (SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & ")"

            oDtsTabla = New DataTable
            Try
                AdapterBDLocal = New OdbcDataAdapter(sSQL, odbcMysql)
                AdapterBDLocal.Fill(oDtsTabla)
                AdapterBDLocal.Dispose()
            Catch ex_bd
                Call WriteLog(ex_bd.ToString)
                Exit Function
            End Try
            AdapterBDLocal = Nothing

            If oDtsTabla.Rows.Count > 0 Then
                PtoPiloto = Trim(oDtsTabla.Rows(0).Item("PtoPiloto"))
                iPuesto = Trim(oDtsTabla.Rows(0).Item("Puesto"))
            End If

            oDtsTabla = Nothing
        Catch ex_bd
            Exit Function
        End Try

        GetPosicionEquipo_y_PilotoEquipoMasAlta = iPuesto

    End Function

End Module
