' Builds the empty table layout of the shared DataSet dsBaseAgenda and loads the channel list into
' it. AnadirTablasAuxiliares clears the set and then adds the agenda table, a set of lookup tables
' and PartidosElvitra, reusing the module variable tabla for each one. RellenarTablasAuxiliares
' then calls other fill routines with an alias id and copies the Televisiones rows from the ODBC
' connection odbcMysql into the TVs table, so it must run after the layout exists. The two
' AnadirCampos functions add phase or channel columns to a table the caller passes in, and report
' failure as False instead of throwing.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Partial Module Mdl_Xml_AGE

    ''' <summary>
    ''' Defines columns only and adds no rows. Every table's column adds sit in their own Try, so if
    ''' one table fails, it is left out and the later tables are still added. Nothing is logged when
    ''' that happens.
    ''' </summary>
    Public Sub AnadirTablasAuxiliares()

        Try

            ' Clearing first lets the sub run again: the table collection rejects a second table
            ' with the same name, and the empty Catch would then silently skip that table. An
            ' exception from Clear itself is ignored and the rebuild goes on.
            dsBaseAgenda.Tables.Clear()
        Catch ex As Exception

        End Try
        Try
            ' Agenda and PartidosElvitra have the same 37 columns in the same order. Changing one
            ' table without the other makes their layouts differ.
            tabla = New DataTable("Agenda")

            ' Most id columns are Int32, but idAgenda, idTipoEvento, idCompe, idCalElvitra and
            ' idPaisIso are text, and the dates and hour are stored as text too. Values written to
            ' these columns must convert to these types.
            tabla.Columns.Add("idAgenda", Type.GetType("System.String"))
            tabla.Columns.Add("idTipoEvento", Type.GetType("System.String"))
            tabla.Columns.Add("idDeporte", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbDeporte", Type.GetType("System.String"))
            tabla.Columns.Add("idCompe", Type.GetType("System.String"))
            tabla.Columns.Add("idCompeElvitra", Type.GetType("System.Int32"))
            tabla.Columns.Add("idCompeUnico", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbCompe", Type.GetType("System.String"))
            tabla.Columns.Add("idCal", Type.GetType("System.Int32"))
            tabla.Columns.Add("idCalElvitra", Type.GetType("System.String"))
            tabla.Columns.Add("nbEvento", Type.GetType("System.String"))
            tabla.Columns.Add("idLoc", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEquipoLoc", Type.GetType("System.String"))
            tabla.Columns.Add("abrEquipoLoc", Type.GetType("System.String"))
            tabla.Columns.Add("idVis", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEquipoVis", Type.GetType("System.String"))
            tabla.Columns.Add("abrEquipoVis", Type.GetType("System.String"))
            tabla.Columns.Add("CodFase", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbFase", Type.GetType("System.String"))
            tabla.Columns.Add("Jornada", Type.GetType("System.Int32"))
            tabla.Columns.Add("Grupo", Type.GetType("System.String"))
            tabla.Columns.Add("idEstado", Type.GetType("System.Int32"))
            tabla.Columns.Add("FechaUTC", Type.GetType("System.String"))
            tabla.Columns.Add("Fecha", Type.GetType("System.String"))
            tabla.Columns.Add("Hora", Type.GetType("System.String"))
            tabla.Columns.Add("idEstadio", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEstadio", Type.GetType("System.String"))
            tabla.Columns.Add("Ciudad", Type.GetType("System.String"))
            tabla.Columns.Add("PaisIso", Type.GetType("System.String"))
            tabla.Columns.Add("idPaisIso", Type.GetType("System.String"))
            tabla.Columns.Add("Coordenadas", Type.GetType("System.String"))
            tabla.Columns.Add("nbTemporada", Type.GetType("System.String"))
            tabla.Columns.Add("Temporada", Type.GetType("System.String"))
            tabla.Columns.Add("idsTelevisiones", Type.GetType("System.String"))
            tabla.Columns.Add("nbTelevisiones", Type.GetType("System.String"))
            tabla.Columns.Add("idDirecto", Type.GetType("System.String"))
            tabla.Columns.Add("CodigosDirecto", Type.GetType("System.String"))

            ' The table joins the DataSet only after every column is added. If any column add
            ' throws, the whole Agenda table is missing from dsBaseAgenda.
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try

        ' The DataSet keeps its own reference to the added table, so clearing tabla here only
        ' frees the shared variable for the next table.
        tabla = Nothing

        ' Unlike Agenda, the constructor runs outside the Try, so only the column and table adds
        ' are guarded.
        tabla = New DataTable("TVs")
        Try

            ' RellenarTablasAuxiliares fills these four columns from Televisiones, writing to them
            ' by these exact names.
            tabla.Columns.Add("idTv", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbTV", Type.GetType("System.String"))
            tabla.Columns.Add("idsTelevisiones", Type.GetType("System.String"))
            tabla.Columns.Add("abrTV", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("Fases")
        Try


            ' The phase code is Int32 here, the same type as CodFase in Agenda and
            ' PartidosElvitra.
            tabla.Columns.Add("CodFase", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbFase", Type.GetType("System.String"))
            tabla.Columns.Add("aliFase", Type.GetType("System.String"))

            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("PruebasMotor")
        Try

            ' Motor events are keyed by idPruebaUnico together with idDeporte, and carry both a
            ' name and an alias column.
            tabla.Columns.Add("idDeporte", Type.GetType("System.Int32"))
            tabla.Columns.Add("idPruebaUnico", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbPrueba", Type.GetType("System.String"))
            tabla.Columns.Add("aliPrueba", Type.GetType("System.String"))

            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("Deportes")
        Try

            ' Like Fases and Competiciones, this lookup holds an id with a name and an alias.
            tabla.Columns.Add("idDeporte", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbDeporte", Type.GetType("System.String"))
            tabla.Columns.Add("aliDeporte", Type.GetType("System.String"))

            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("Competiciones")
        Try

            tabla.Columns.Add("idCompeUnico", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbCompe", Type.GetType("System.String"))
            tabla.Columns.Add("aliCompe", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("EquiposElvitra")
        Try

            ' Each row pairs a local team id with an Elvitra team id. The same row also holds the
            ' alias and abbreviation used for the team.
            tabla.Columns.Add("idEquipo", Type.GetType("System.Int32"))
            tabla.Columns.Add("idEquipoElvitra", Type.GetType("System.Int32"))
            tabla.Columns.Add("aliEquipo", Type.GetType("System.String"))
            tabla.Columns.Add("abrEquipo", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("FasesElvitra")
        Try

            ' Each row carries both an Elvitra phase code and a CodFase, with names for both.
            tabla.Columns.Add("CodFaseElvitra", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbFaseElvitra", Type.GetType("System.String"))
            tabla.Columns.Add("CodFase", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbFase", Type.GetType("System.String"))
            tabla.Columns.Add("aliFase", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("CompeticionesElvitra")
        Try

            ' Here idCompe and Temporada are Int32, while the columns of the same names in Agenda
            ' and PartidosElvitra are String. Copying values between these tables therefore goes
            ' through a type conversion.
            tabla.Columns.Add("idCompe", Type.GetType("System.Int32"))
            tabla.Columns.Add("idCompeElvitra", Type.GetType("System.Int32"))
            tabla.Columns.Add("idCompeUnico", Type.GetType("System.Int32"))
            tabla.Columns.Add("Temporada", Type.GetType("System.Int32"))
            tabla.Columns.Add("idSeasonElvitra", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbCompe", Type.GetType("System.String"))
            tabla.Columns.Add("idDeporte", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbF1", Type.GetType("System.String"))
            tabla.Columns.Add("nbF45", Type.GetType("System.String"))
            tabla.Columns.Add("idTemporada", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("EstadiosElvitra")
        Try

            ' The Coordenadas column here is text, matching the Coordenadas column of Agenda.
            tabla.Columns.Add("idVenue", Type.GetType("System.Int32"))
            tabla.Columns.Add("Venue", Type.GetType("System.String"))
            tabla.Columns.Add("Coordenadas", Type.GetType("System.String"))
            tabla.Columns.Add("Localidad", Type.GetType("System.String"))
            tabla.Columns.Add("Provincia", Type.GetType("System.String"))
            tabla.Columns.Add("Pais", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        tabla = New DataTable("Paises")
        Try

            ' idPaisIso is Int32 here but String in Agenda and PartidosElvitra.
            tabla.Columns.Add("idPaisIso", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbPaisINT", Type.GetType("System.String"))
            tabla.Columns.Add("Pais", Type.GetType("System.String"))
            tabla.Columns.Add("AlfaIso3", Type.GetType("System.String"))
            tabla.Columns.Add("PaisINT", Type.GetType("System.String"))
            tabla.Columns.Add("nbPais", Type.GetType("System.String"))
            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing

        Try
            ' Having the same column types in the same order as Agenda lets a row's ItemArray move
            ' between the two tables without conversion.
            tabla = New DataTable("PartidosElvitra")
            tabla.Columns.Add("idAgenda", Type.GetType("System.String"))
            tabla.Columns.Add("idTipoEvento", Type.GetType("System.String"))
            tabla.Columns.Add("idDeporte", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbDeporte", Type.GetType("System.String"))
            tabla.Columns.Add("idCompe", Type.GetType("System.String"))
            tabla.Columns.Add("idCompeElvitra", Type.GetType("System.Int32"))
            tabla.Columns.Add("idCompeUnico", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbCompe", Type.GetType("System.String"))
            tabla.Columns.Add("idCal", Type.GetType("System.Int32"))
            tabla.Columns.Add("idCalElvitra", Type.GetType("System.String"))
            tabla.Columns.Add("nbEvento", Type.GetType("System.String"))
            tabla.Columns.Add("idLoc", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEquipoLoc", Type.GetType("System.String"))
            tabla.Columns.Add("abrEquipoLoc", Type.GetType("System.String"))
            tabla.Columns.Add("idVis", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEquipoVis", Type.GetType("System.String"))
            tabla.Columns.Add("abrEquipoVis", Type.GetType("System.String"))
            tabla.Columns.Add("CodFase", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbFase", Type.GetType("System.String"))
            tabla.Columns.Add("Jornada", Type.GetType("System.Int32"))
            tabla.Columns.Add("Grupo", Type.GetType("System.String"))
            tabla.Columns.Add("idEstado", Type.GetType("System.Int32"))
            tabla.Columns.Add("FechaUTC", Type.GetType("System.String"))
            tabla.Columns.Add("Fecha", Type.GetType("System.String"))
            tabla.Columns.Add("Hora", Type.GetType("System.String"))
            tabla.Columns.Add("idEstadio", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEstadio", Type.GetType("System.String"))
            tabla.Columns.Add("Ciudad", Type.GetType("System.String"))
            tabla.Columns.Add("PaisIso", Type.GetType("System.String"))
            tabla.Columns.Add("idPaisIso", Type.GetType("System.String"))
            tabla.Columns.Add("Coordenadas", Type.GetType("System.String"))
            tabla.Columns.Add("nbTemporada", Type.GetType("System.String"))
            tabla.Columns.Add("Temporada", Type.GetType("System.String"))
            tabla.Columns.Add("idsTelevisiones", Type.GetType("System.String"))
            tabla.Columns.Add("nbTelevisiones", Type.GetType("System.String"))
            tabla.Columns.Add("idDirecto", Type.GetType("System.String"))
            tabla.Columns.Add("CodigosDirecto", Type.GetType("System.String"))

            dsBaseAgenda.Tables.Add(tabla)
        Catch ex As Exception

        End Try
        tabla = Nothing


    End Sub

    ''' <summary>
    ''' AnadirTablasAuxiliares must run first. Without a TVs table, NewRow fails, and the outer
    ''' Catch logs the error and skips loading the channels.
    ''' </summary>
    Public Sub RellenarTablasAuxiliares(ByVal idAlias As Integer)
        Dim Tabla1 As DataTable
        Dim sql As String

        ' These calls run outside any Try in this sub. An exception from one of them leaves the
        ' sub before the channel list is loaded.
        RellenarNombreFases(idAlias)

        RellenarNombreCompeticiones(idAlias)

        RellenarNombreDeportes(idAlias)

        RellenarNombrePruebasMotor(idAlias)


        ' This is the only fill routine here that takes no idAlias.
        RellenarTablaPaises()

        Try

            Dim TABLA4 As DataTable
            TABLA4 = dsBaseAgenda.Tables("TVs")
            ' Every column is read, but only idTV, nbTV, abrTV and idsTelevisiones are copied.
            sql = "SELECT * FROM Televisiones"
            Dim odbcAdaptador As OdbcDataAdapter
            Tabla1 = New DataTable

            ' If the query or Fill fails, the error is logged and the sub returns before any row
            ' is added, so TVs stays empty. The adapter is disposed only on the success path.
            Try
                odbcAdaptador = New OdbcDataAdapter(sql, odbcMysql)
                odbcAdaptador.Fill(Tabla1)
                odbcAdaptador.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Return
            End Try

            odbcAdaptador = Nothing

            Dim i, j As Integer
            Dim row As DataRow

            For j = 0 To Tabla1.Rows.Count - 1

                row = TABLA4.NewRow

                ' InicializarRow runs first. The four assignments below then overwrite whatever it
                ' put in those columns.
                InicializarRow(row)

                ' Source columns are read by name. If Televisiones lacks one, the outer Catch logs
                ' the error, and rows added before that point stay in TVs.
                row("idTv") = Tabla1.Rows(j).Item("idTV")
                row("nbTV") = Tabla1.Rows(j).Item("nbTV")
                row("abrTV") = Tabla1.Rows(j).Item("abrTV")
                row("idsTelevisiones") = Tabla1.Rows(j).Item("idsTelevisiones")
                ' A channel named NINGUNA in any letter case keeps its row but gets an empty nbTV.
                ' For example, "Ninguna" becomes "", while idTv, abrTV and idsTelevisiones keep
                ' their source values.
                If UCase(Tabla1.Rows(j).Item("nbTV")) = "NINGUNA" Then
                    row("nbTV") = ""
                    row("nbTV") = ""
                End If

                ' Each row joins TVs as soon as it is built, so a failure part-way through leaves
                ' the earlier channels loaded.
                TABLA4.Rows.Add(row)

            Next

            Tabla1 = Nothing

        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try

    End Sub

    Public Sub Prueba()

    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns the boxed Boolean as Object: True if both
    ''' columns and the table were added, False on any exception. Steps done before the failure are
    ''' not undone. For example, if ds1 already holds a table with tabla's name, CodFase and nbFase
    ''' stay on tabla but the table is not added. If tabla already has a CodFase column, the first
    ''' add throws and the result is False.
    ''' </summary>
    Function AnadirCamposDataSetTablaFases(ByVal ds1 As DataSet, ByVal tabla As DataTable)
        Dim resultado As Object

        resultado = True
        Try
            tabla.Columns.Add("CodFase", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbFase", Type.GetType("System.String"))
            ds1.Tables.Add(tabla)
        Catch ex As Exception
            resultado = False
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Adds the same four columns, in the same order and types, as the TVs table in
    ''' AnadirTablasAuxiliares. A partial failure leaves the columns on tabla and returns False, as
    ''' in AnadirCamposDataSetTablaFases.
    ''' </summary>
    Function AnadirCamposDataSetTablaTeles(ByVal ds1 As DataSet, ByVal tabla As DataTable)
        Dim resultado As Object

        resultado = True
        Try
            tabla.Columns.Add("idTv", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbTV", Type.GetType("System.String"))
            tabla.Columns.Add("idsTelevisiones", Type.GetType("System.String"))
            tabla.Columns.Add("abrTV", Type.GetType("System.String"))
            ds1.Tables.Add(tabla)
        Catch ex As Exception
            resultado = False
        End Try

        Return resultado
    End Function

End Module
