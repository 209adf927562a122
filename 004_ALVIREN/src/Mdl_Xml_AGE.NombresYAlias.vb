' Loads lookup tables from an ODBC source into named tables of the shared DataSet dsBaseAgenda:
' phases, countries, motor tests, sports, teams and competitions. For most of these, an IFNULL or
' COALESCE in the query puts a display alias in place of the name when the Alias table has one for
' the given idAlias. Each Rellenar routine appends rows whose columns are first preset by
' InicializarRow. The Get functions then search those in-memory tables by id and return the
' trimmed alias, so they give "" or the supplied default until the matching Rellenar routine has
' filled the table. WriteToFileDataTable dumps any of these tables as tab-separated text.
Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Partial Module Mdl_Xml_AGE


    ''' <summary>
    ''' Writes a header line of column names, then one line per row. The rows are sorted by the
    ''' Grupo and Puesto columns, so the table must have both. Any error is swallowed after closing
    ''' the file. File number 10 is fixed, so it must not be held open by other code while this
    ''' runs.
    ''' </summary>
    Public Sub WriteToFileDataTable(ByVal nbFuncion As String, ByVal ds1 As DataSet, szTable As String)

        Try

            Dim Linea As String
            Dim drFichero() As DataRow
            Dim dt As DataTable
            Dim ordinal As Short
            Dim ord1 As Short
            ' For example, szTable "Fases" and nbFuncion "Carga" give
            ' c:\drasara\age\Fases_Carga.txt.
            Dim szFileName As String = "c:\drasara\age\" & szTable & "_" & nbFuncion & ".txt"

            '*** Ya existe el Directorio
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal("c:\drasara\age")) Then MkDir(RutaLocal("c:\drasara\age"))

            ' OpenMode.Output creates the file or replaces its earlier content.
            FileOpen(10, RutaLocal(szFileName), OpenMode.Output)

            dt = ds1.Tables(szTable)

            Linea = ""

            ' Every column name is followed by a tab, so the header line ends with a trailing tab,
            ' and the data lines below do the same.
            For ordinal = 0 To dt.Columns.Count - 1
                Linea &= dt.Columns(ordinal).ColumnName & vbTab

            Next ordinal

            PrintLine(10, Linea)

            ' An empty filter selects every row and the second argument sets the sort order. A
            ' missing Grupo or Puesto column makes Select throw, which ends in the Catch after
            ' only the header is written.
            drFichero = dt.Select("", "Grupo, Puesto")

            ' For an empty table UBound of the empty array is -1, so the loop body never runs and
            ' the file holds just the header.
            For ordinal = 0 To UBound(drFichero)
                Linea = ""
                For ord1 = 0 To dt.Columns.Count - 1
                    ' Nulls are written as "-" so every line keeps one field per header column.
                    ' For example, values "A ", DBNull and 3 give "A", "-" and "3", each followed
                    ' by a tab.
                    If Not IsDBNull(drFichero(ordinal)(ord1)) Then
                        Linea &= Trim(drFichero(ordinal)(ord1)) & vbTab
                    Else
                        Linea &= "-" & vbTab
                    End If
                Next ord1
                PrintLine(10, Linea)
            Next ordinal
            FileClose(10)

        Catch ex As Exception
            ' Closing here frees file number 10 when an error occurs after it was opened.
            FileClose(10)
        End Try

    End Sub

    ''' <summary>
    ''' Gives every column of a new row a non-null value: "" for String columns, matched by the
    ''' type's full name, and 0 for every other type. Callers then overwrite only the columns they
    ''' know, and the rest never stay DBNull.
    ''' </summary>
    Public Sub InicializarRow(ByVal wRow As DataRow)
        Dim wType As Type
        Dim ordinal As Short

        For ordinal = 0 To wRow.Table.Columns.Count - 1

            wType = wRow.Table.Columns.Item(ordinal).DataType

            If wType.ToString = "System.String" Then
                wRow(ordinal) = ""
            Else
                wRow(ordinal) = 0
            End If

        Next ordinal
    End Sub


    ''' <summary>
    ''' Appends one row per concept of idTipo 22 to the Fases table. Its alias comes from Alias rows
    ''' of idTipoItem 13 for the given idAlias. After the query rows it adds a blank phase with
    ''' CodFase 0, so GetAliasFase(0) finds a row and returns "".
    ''' </summary>
    Public Sub RellenarNombreFases(ByVal idAlias As Integer)
        Dim DtsAux As DataTable
        Dim drFase As DataRow

        Dim strSQL As String
        Dim daSQL As OdbcDataAdapter

        Dim dtFases As DataTable
        Dim ordinal As Integer

        Try
            dtFases = dsBaseAgenda.Tables("Fases")

            strSQL = "SELECT CON.idConcepto, CON.nbConcepto,  IFNULL(ALI.nbAlias, CON.nbConcepto) as aliFase FROM Conceptos CON"
            strSQL &= " LEFT OUTER JOIN Alias ALI  ON  ALI.idItem = CON.idConcepto"
            strSQL &= " AND ALI.idTipoItem = 13"
            ' The alias filters sit in the ON clause rather than in WHERE, so the LEFT JOIN still
            ' returns concepts that have no alias, and IFNULL then gives them their own name. Trim
            ' turns the integer into text, for example 5 becomes "5".
            strSQL &= " AND ALI.idAlias =  " & Trim(idAlias)
            strSQL &= " WHERE CON.idTipo = 22 "


            DtsAux = New DataTable

            ' A failed query is logged and the routine leaves at once, so in that case not even
            ' the blank phase row is added.
            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                Exit Sub
            End Try

            daSQL = Nothing

            ' The table is appended to and not cleared, so calling this again adds the same phases
            ' again. The lookups only ever read the first matching row.
            For ordinal = 0 To DtsAux.Rows.Count - 1
                drFase = dtFases.NewRow
                InicializarRow(drFase)
                drFase("CodFase") = DtsAux.Rows(ordinal).Item("idConcepto")
                drFase("nbFase") = DtsAux.Rows(ordinal).Item("nbConcepto")
                drFase("aliFase") = DtsAux.Rows(ordinal).Item("aliFase")
                dtFases.Rows.Add(drFase)
            Next ordinal
            DtsAux = Nothing

            '------ AÑADIR FASE VACIA
            drFase = dtFases.NewRow
            InicializarRow(drFase)
            drFase("CodFase") = 0
            drFase("nbFase") = ""
            drFase("aliFase") = ""
            dtFases.Rows.Add(drFase)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies five columns of every Paises row into the Paises table with no alias handling. A
    ''' failed query is logged and nothing is added.
    ''' </summary>
    Public Sub RellenarTablaPaises()
        Dim DtsAux As DataTable
        Dim drPais As DataRow

        Dim strSQL As String
        Dim daSQL As OdbcDataAdapter

        Dim dtPaises As DataTable
        Dim ordinal As Integer

        Try
            dtPaises = dsBaseAgenda.Tables("Paises")

            strSQL = "SELECT Pais, nbPais, nbPaisINT, AlfaISO3, idPaisISO FROM Paises"

            DtsAux = New DataTable

            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                Exit Sub
            End Try

            daSQL = Nothing

            For ordinal = 0 To DtsAux.Rows.Count - 1
                drPais = dtPaises.NewRow
                InicializarRow(drPais)
                drPais("Pais") = DtsAux.Rows(ordinal).Item("Pais")
                drPais("nbPais") = DtsAux.Rows(ordinal).Item("nbPais")
                drPais("nbPaisINT") = DtsAux.Rows(ordinal).Item("nbPaisINT")
                drPais("AlfaISO3") = DtsAux.Rows(ordinal).Item("AlfaISO3")
                drPais("idPaisISO") = DtsAux.Rows(ordinal).Item("idPaisISO")
                dtPaises.Rows.Add(drPais)
            Next ordinal
            DtsAux = Nothing

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Runs the same query three times, for competitions 7300, 7303 and 7304, with alias item types
    ''' 10, 11 and 12. It tags the resulting rows with idDeporte 10, 11 and 111 respectively.
    ''' GetAliasPrueba searches on that tag together with idPruebaUnico.
    ''' </summary>
    Public Sub RellenarNombrePruebasMotor(ByVal idAlias As Integer)

        ' The table is looked up before any Try, so a missing PruebasMotor table raises to the
        ' caller.
        Dim dtPruebasMotor As DataTable = dsBaseAgenda.Tables("PruebasMotor")
        Dim DtsAux As DataTable
        Dim drPrueba As DataRow
        Dim strSQL As String
        Dim daSQL As OdbcDataAdapter
        Dim ordinal As Integer

        Try

            strSQL = "SELECT CPP.idPruebaUnico, CPP.nbPrueba,  IFNULL(ALI.nbAlias, CPP.nbPrueba) as aliPrueba FROM CalendarioPruebasPlantilla CPP"
            strSQL &= " LEFT OUTER JOIN Alias ALI  ON  ALI.idItem = CPP.idPruebaUnico"
            strSQL &= " AND ALI.idTipoItem = 10"
            strSQL &= " AND ALI.idAlias =  " & Trim(idAlias)
            strSQL &= " WHERE CPP.idCompeUnico = 7300 "
            ' Only tests with idPruebaUnico above -100 are loaded.
            strSQL &= " AND CPP.idPruebaUnico > -100"

            DtsAux = New DataTable

            ' Exit Sub on a failed query also skips the later blocks, so a failure in the 7300
            ' query leaves the 7303 and 7304 tests unloaded.
            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                Exit Sub
            End Try

            daSQL = Nothing

            For ordinal = 0 To DtsAux.Rows.Count - 1
                drPrueba = dtPruebasMotor.NewRow
                InicializarRow(drPrueba)
                ' The tag is a constant chosen per block and is not taken from the query.
                drPrueba("idDeporte") = 10
                drPrueba("idPruebaUnico") = DtsAux.Rows(ordinal).Item("idPruebaUnico")
                drPrueba("nbPrueba") = DtsAux.Rows(ordinal).Item("nbPrueba")
                drPrueba("aliPrueba") = DtsAux.Rows(ordinal).Item("aliPrueba")
                dtPruebasMotor.Rows.Add(drPrueba)
            Next ordinal
            DtsAux = Nothing
        Catch ex As Exception
        End Try

        ' Errors in this block's loop are swallowed by its outer Catch, and execution continues
        ' with the third block.
        Try
            strSQL = "SELECT CPP.idPruebaUnico, CPP.nbPrueba,  IFNULL(ALI.nbAlias, CPP.nbPrueba) as aliPrueba FROM CalendarioPruebasPlantilla CPP"
            strSQL &= " LEFT OUTER JOIN Alias ALI  ON  ALI.idItem = CPP.idPruebaUnico"
            strSQL &= " AND ALI.idTipoItem = 11"
            strSQL &= " AND ALI.idAlias =  " & Trim(idAlias)
            strSQL &= " WHERE CPP.idCompeUnico = 7303 "
            strSQL &= " AND CPP.idPruebaUnico > -100"

            DtsAux = New DataTable

            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                Exit Sub
            End Try

            daSQL = Nothing

            For ordinal = 0 To DtsAux.Rows.Count - 1
                drPrueba = dtPruebasMotor.NewRow
                InicializarRow(drPrueba)
                drPrueba("idDeporte") = 11
                drPrueba("idPruebaUnico") = DtsAux.Rows(ordinal).Item("idPruebaUnico")
                drPrueba("nbPrueba") = DtsAux.Rows(ordinal).Item("nbPrueba")
                drPrueba("aliPrueba") = DtsAux.Rows(ordinal).Item("aliPrueba")
                dtPruebasMotor.Rows.Add(drPrueba)
            Next ordinal
            DtsAux = Nothing
        Catch ex As Exception
        End Try

        ' This third block has no outer Try, so an error while copying its rows, such as a missing
        ' column, propagates to the caller.
        strSQL = "SELECT CPP.idPruebaUnico, CPP.nbPrueba,  IFNULL(ALI.nbAlias, CPP.nbPrueba) as aliPrueba FROM CalendarioPruebasPlantilla CPP"
        strSQL &= " LEFT OUTER JOIN Alias ALI  ON  ALI.idItem = CPP.idPruebaUnico"
        strSQL &= " AND ALI.idTipoItem = 12"
        strSQL &= " AND ALI.idAlias =  " & Trim(idAlias)
        strSQL &= " WHERE CPP.idCompeUnico = 7304 "
        strSQL &= " AND CPP.idPruebaUnico > -100"

        DtsAux = New DataTable

        Try
            daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
            daSQL.Fill(DtsAux)
            daSQL.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try

        daSQL = Nothing

        For ordinal = 0 To DtsAux.Rows.Count - 1
            drPrueba = dtPruebasMotor.NewRow
            InicializarRow(drPrueba)
            drPrueba("idDeporte") = 111
            drPrueba("idPruebaUnico") = DtsAux.Rows(ordinal).Item("idPruebaUnico")
            drPrueba("nbPrueba") = DtsAux.Rows(ordinal).Item("nbPrueba")
            drPrueba("aliPrueba") = DtsAux.Rows(ordinal).Item("aliPrueba")
            dtPruebasMotor.Rows.Add(drPrueba)
        Next ordinal
        DtsAux = Nothing

    End Sub
    ''' <summary>
    ''' Appends one row per concept of idTipo 4 to the Deportes table, with aliases from Alias rows
    ''' of idTipoItem 14 and the name as fallback.
    ''' </summary>
    Public Sub RellenarNombreDeportes(ByVal idAlias As Integer)
        Dim DtsAux As DataTable
        Dim drDeporte As DataRow

        Dim strSQL As String
        Dim daSQL As OdbcDataAdapter

        Dim dtDeportes As DataTable
        Dim ordinal As Integer

        Try
            dtDeportes = dsBaseAgenda.Tables("Deportes")

            strSQL = "SELECT CON.idConcepto, CON.nbConcepto,  IFNULL(ALI.nbAlias, CON.nbConcepto) as aliDeporte FROM Conceptos CON"
            strSQL &= " LEFT OUTER JOIN Alias ALI  ON  ALI.idItem = CON.idConcepto"
            strSQL &= " AND ALI.idTipoItem = 14"
            strSQL &= " AND ALI.idAlias =  " & Trim(idAlias)
            ' The trailing space keeps the clause separate if more text is appended.
            strSQL &= " WHERE CON.idTipo = 4 "


            DtsAux = New DataTable

            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch exc As Exception
                WriteLog(exc.ToString())
                Exit Sub
            End Try

            daSQL = Nothing

            For ordinal = 0 To DtsAux.Rows.Count - 1
                drDeporte = dtDeportes.NewRow
                InicializarRow(drDeporte)
                drDeporte("idDeporte") = DtsAux.Rows(ordinal).Item("idConcepto")
                drDeporte("nbDeporte") = DtsAux.Rows(ordinal).Item("nbConcepto")
                drDeporte("aliDeporte") = DtsAux.Rows(ordinal).Item("aliDeporte")
                dtDeportes.Rows.Add(drDeporte)
            Next ordinal
            DtsAux = Nothing

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads teams whose ids appear in the comma-separated sIdsEquiposElvitra and that belong to
    ''' sports 1, 101, 16 or 116. Their aliases come from Alias rows of idTipoItem 2 for idAlias.
    ''' </summary>
    Public Sub RellenarNombreEquipos(ByVal idAlias As Integer,
                                     ByVal sIdsEquiposElvitra As String)

        Dim DtsAux As DataTable
        Dim drEquipo As DataRow

        Dim strSQL As String
        Dim daSQL As OdbcDataAdapter

        Dim dtEquipos As DataTable
        Dim ordinal As Integer

        Dim sIdsValidos As New List(Of String)
        Dim lIdElvitra As Long

        Try
            dtEquipos = dsBaseAgenda.Tables("EquiposElvitra")

            ' A Nothing list leaves sIdsValidos empty.
            If sIdsEquiposElvitra IsNot Nothing Then
                For Each sId As String In sIdsEquiposElvitra.Split(","c)
                    ' Only entries that parse as Long are kept, and each is rewritten from the
                    ' parsed value. For example "12, x ,034" yields "12" and "34", and the IN list
                    ' below becomes "12,34".
                    If Long.TryParse(Trim(sId), lIdElvitra) Then sIdsValidos.Add(lIdElvitra.ToString())
                Next
            End If

            ' COALESCE tries the alias first, then the abbreviation, then the full team name,
            ' taking the first that is not null.
            strSQL = "SELECT EQU.idEquipoElvitra, EQU.idEquipo, EQU.abrEquipo, COALESCE(ALI.nbAlias, EQU.abrEquipo, EQU.nbEquipo) as aliasEquipo FROM Equipos EQU  "
            ' The alias is matched on idItemElvitra, not idItem, because teams are keyed by their
            ' Elvitra id.
            strSQL &= " LEFT OUTER JOIN Alias ALI ON ALI.idItemElvitra = EQU.idEquipoElvitra AND ALI.idTipoItem = 2 AND idAlias = " & Trim(idAlias)
            strSQL &= "  WHERE EQU.idDeporte IN (1,101,16,116)"
            strSQL &= " AND EQU.idEquipoElvitra IN(" & String.Join(",", sIdsValidos) & ")"


            DtsAux = New DataTable

            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch exc As Exception
                WriteLog(exc.ToString())
                Exit Sub
            End Try

            daSQL = Nothing

            For ordinal = 0 To DtsAux.Rows.Count - 1
                drEquipo = dtEquipos.NewRow
                InicializarRow(drEquipo)
                ' The query's aliasEquipo column is stored under aliEquipo, which is the name
                ' GetAliasEquipo reads.
                drEquipo("idEquipoElvitra") = DtsAux.Rows(ordinal).Item("idEquipoElvitra")
                drEquipo("idEquipo") = DtsAux.Rows(ordinal).Item("idEquipo")
                drEquipo("aliEquipo") = DtsAux.Rows(ordinal).Item("aliasEquipo")
                drEquipo("abrEquipo") = DtsAux.Rows(ordinal).Item("abrEquipo")
                dtEquipos.Rows.Add(drEquipo)
            Next ordinal
            DtsAux = Nothing

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns the trimmed aliEquipo of the first EquiposElvitra row with the given id, or "" when
    ''' no row matches. That includes the case where RellenarNombreEquipos has not loaded the team.
    ''' </summary>
    Public Function GetAliasEquipo(ByVal idEquipoElvitra As Integer) As String
        GetAliasEquipo = ""
        Dim dtEquiposAliases As DataTable = dsBaseAgenda.Tables("EquiposElvitra")
        Dim drEquiposAliases() As DataRow
        Dim strBusqueda As String

        ' The id is an Integer, so the filter needs no quotes, for example "idEquipoElvitra = 123".
        strBusqueda = "idEquipoElvitra = " & Trim(idEquipoElvitra)
        drEquiposAliases = dtEquiposAliases.Select(strBusqueda)

        If drEquiposAliases.Count > 0 Then
            GetAliasEquipo = Trim(drEquiposAliases(0).Item("aliEquipo"))
        End If
    End Function
    ''' <summary>
    ''' Returns the first matching row's idEquipo as a trimmed string, or "" when the team is not in
    ''' EquiposElvitra.
    ''' </summary>
    Public Function GetIdEquipo(ByVal idEquipoElvitra As Integer) As String
        GetIdEquipo = ""
        Dim dtEquiposAliases As DataTable = dsBaseAgenda.Tables("EquiposElvitra")
        Dim drEquiposAliases() As DataRow
        Dim strBusqueda As String

        strBusqueda = "idEquipoElvitra = " & Trim(idEquipoElvitra)
        drEquiposAliases = dtEquiposAliases.Select(strBusqueda)

        If drEquiposAliases.Count > 0 Then
            GetIdEquipo = Trim(drEquiposAliases(0).Item("idEquipo"))
        End If
    End Function

    ''' <summary>
    ''' Returns the first matching row's abbreviation, trimmed, or "" when the team is not loaded.
    ''' </summary>
    Public Function GetAbrEquipo(ByVal idEquipoElvitra As Integer) As String
        GetAbrEquipo = ""
        Dim dtEquiposAliases As DataTable = dsBaseAgenda.Tables("EquiposElvitra")
        Dim drEquiposAliases() As DataRow
        Dim strBusqueda As String

        strBusqueda = "idEquipoElvitra = " & Trim(idEquipoElvitra)
        drEquiposAliases = dtEquiposAliases.Select(strBusqueda)

        If drEquiposAliases.Count > 0 Then
            GetAbrEquipo = Trim(drEquiposAliases(0).Item("abrEquipo"))
        End If
    End Function
    ''' <summary>
    ''' Returns the trimmed aliDeporte of the first Deportes row with that idDeporte, or "" when
    ''' none matches.
    ''' </summary>
    Public Function GetAliasDeporte(ByVal idDeporte As Integer) As String
        GetAliasDeporte = ""
        Dim dtDeportesAliases As DataTable = dsBaseAgenda.Tables("Deportes")
        Dim drDeportesAliases() As DataRow
        Dim strBusqueda As String

        strBusqueda = "idDeporte = " & Trim(idDeporte)
        drDeportesAliases = dtDeportesAliases.Select(strBusqueda)

        If drDeportesAliases.Count > 0 Then
            GetAliasDeporte = Trim(drDeportesAliases(0).Item("aliDeporte"))
        End If
    End Function

    ''' <summary>
    ''' Searches on CodFase, the column RellenarNombreFases fills from idConcepto. An id of 0
    ''' matches the blank phase row and returns "".
    ''' </summary>
    Public Function GetAliasFase(ByVal idFase As Integer) As String
        GetAliasFase = ""
        Dim dtFasesAliases As DataTable = dsBaseAgenda.Tables("Fases")
        Dim drFasesAliases() As DataRow
        Dim strBusqueda As String

        strBusqueda = "CodFase = " & Trim(idFase)
        drFasesAliases = dtFasesAliases.Select(strBusqueda)

        If drFasesAliases.Count > 0 Then
            GetAliasFase = Trim(drFasesAliases(0).Item("aliFase"))
        End If
    End Function
    ''' <summary>
    ''' Unlike the other lookups, this returns nbPruebaDefault when no row matches. Both the sport
    ''' tag and the test id must match. For example, idDeporte 11 with idPruebaUnico 5 only finds
    ''' tests loaded from competition 7303.
    ''' </summary>
    Public Function GetAliasPrueba(ByVal idDeporte As Integer, ByVal idPruebaUnico As Integer, ByVal nbPruebaDefault As String) As String
        GetAliasPrueba = nbPruebaDefault
        Dim dtPruebasMotor As DataTable = dsBaseAgenda.Tables("PruebasMotor")
        Dim drPruebaMotor() As DataRow
        Dim strBusqueda As String

        ' The sport and test conditions are joined with AND, and the missing space before "=" does
        ' not matter to the filter syntax.
        strBusqueda = "idDeporte = " & Trim(idDeporte) & " AND idPruebaUnico= " & Trim(idPruebaUnico)
        drPruebaMotor = dtPruebasMotor.Select(strBusqueda)

        If drPruebaMotor.Count > 0 Then
            GetAliasPrueba = Trim(drPruebaMotor(0).Item("aliPrueba"))
        End If
    End Function


    ''' <summary>
    ''' Appends one row per competition with idEstado 0 to the Competiciones table. Its alias comes
    ''' from Alias rows of idTipoItem 9 joined on idCompeUnico.
    ''' </summary>
    Public Sub RellenarNombreCompeticiones(ByVal idAlias As Integer)
        Dim dtCompeticiones As DataTable = dsBaseAgenda.Tables("Competiciones")
        Dim DtsAux As DataTable
        Dim drCompeticion As DataRow
        Dim strSQL As String
        Dim daSQL As OdbcDataAdapter
        Dim ordinal As Integer
        Dim idCompeUnico As Integer


        strSQL = "SELECT COM.idCompe, COM.idCompeUnico, COM.nbCompe,  IFNULL(ALI.nbAlias, COM.nbCompe) as aliCompe FROM Competiciones COM"
        strSQL &= " LEFT OUTER JOIN Alias ALI  ON  ALI.idItem = COM.idCompeUnico"
        strSQL &= " AND ALI.idTipoItem = 9"
        strSQL &= " AND ALI.idAlias =  " & Trim(idAlias)
        strSQL &= "  WHERE COM.idEstado = 0"

        Try

            DtsAux = New DataTable

            Try
                daSQL = New OdbcDataAdapter(strSQL, odbcMysql)
                daSQL.Fill(DtsAux)
                daSQL.Dispose()
            Catch exc As Exception
                WriteLog(exc.ToString())
                ' A failed query is logged and the routine returns with the table unchanged.
                Exit Sub
            End Try

            daSQL = Nothing

            For ordinal = 0 To DtsAux.Rows.Count - 1
                drCompeticion = dtCompeticiones.NewRow
                InicializarRow(drCompeticion)
                ' The id is read into an Integer, so a value that does not convert raises and ends
                ' in the Catch below. Rows added before it stay in the table.
                idCompeUnico = DtsAux.Rows(ordinal).Item("idCompeUnico")
                If idCompeUnico = 6007 Then
                    strSQL = DtsAux.Rows(ordinal).Item("aliCompe")
                End If
                drCompeticion("idCompeUnico") = DtsAux.Rows(ordinal).Item("idCompeUnico")
                drCompeticion("nbCompe") = DtsAux.Rows(ordinal).Item("nbCompe")
                drCompeticion("aliCompe") = DtsAux.Rows(ordinal).Item("aliCompe")
                dtCompeticiones.Rows.Add(drCompeticion)
            Next ordinal
            DtsAux = Nothing

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the trimmed aliCompe of the first Competiciones row with that idCompeUnico. It
    ''' returns "" when none matches, and also on any error, such as a missing table, because the
    ''' whole lookup is inside Try.
    ''' </summary>
    Public Function GetAliasCompeticion(ByVal idCompeUnico As Integer) As String
        GetAliasCompeticion = ""
        Try
            Dim dtCompeticiones As DataTable = dsBaseAgenda.Tables("Competiciones")
            Dim drCompeticiones() As DataRow
            Dim strBusqueda As String

            strBusqueda = "idCompeUnico = " & Trim(idCompeUnico)
            drCompeticiones = dtCompeticiones.Select(strBusqueda)

            If drCompeticiones.Count > 0 Then
                GetAliasCompeticion = Trim(drCompeticiones(0).Item("aliCompe"))
            End If
        Catch ex As Exception
        End Try
    End Function


End Module
