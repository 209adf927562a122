' Builds and keeps an in-memory standings table inside a DataSet, with DsClasificacion as a
' module-level DataSet open to the whole program. PrepararDatasetClasificacion asks CrearTablaCLF
' for a table named "ClasificacionTmp". CrearTablaCLF either builds that table with the fixed
' column set from AnadirCamposDataSetTabla, or empties the rows of an existing one so its columns
' are kept. InicializarRow fills a row with empty strings or zeros by column type.
' WriteToFileDataTable dumps a table as tab-separated text when debugging is on.
Imports DRANEVIK.DatosGenerales
Module Mdl_Dataset

    ' DATASET
    Public DsClasificacion As New DataSet


    ''' <summary>
    ''' Adds the full standings column set to tabla, then attaches tabla to ds1, returning True on
    ''' success and False if any step throws. There is no As clause, so the result comes back as
    ''' Object. Columns go in before the table is attached, so a failure partway through leaves a
    ''' partly built table that is not in ds1.
    ''' </summary>
    Public Function AnadirCamposDataSetTabla(ds1 As DataSet, tabla As DataTable)
        Dim bolControl

        bolControl = True
        Try


            tabla.Columns.Add("idCompe", Type.GetType("System.Int32"))
            tabla.Columns.Add("idEquipo", Type.GetType("System.Int32"))
            tabla.Columns.Add("nbEquipo", Type.GetType("System.String"))
            tabla.Columns.Add("CodFase", Type.GetType("System.Int32"))
            tabla.Columns.Add("Jornada", Type.GetType("System.Int32"))
            tabla.Columns.Add("Grupo", Type.GetType("System.String"))
            tabla.Columns.Add("Puesto", Type.GetType("System.Int32"))
            tabla.Columns.Add("Puntos", Type.GetType("System.Int32"))
            tabla.Columns.Add("PJ", Type.GetType("System.Int32"))
            tabla.Columns.Add("PG", Type.GetType("System.Int32"))
            tabla.Columns.Add("PP", Type.GetType("System.Int32"))
            tabla.Columns.Add("PE", Type.GetType("System.Int32"))

            tabla.Columns.Add("PJC", Type.GetType("System.Int32"))
            tabla.Columns.Add("PGC", Type.GetType("System.Int32"))
            tabla.Columns.Add("PPC", Type.GetType("System.Int32"))
            tabla.Columns.Add("PEC", Type.GetType("System.Int32"))

            tabla.Columns.Add("PJF", Type.GetType("System.Int32"))
            tabla.Columns.Add("PGF", Type.GetType("System.Int32"))
            tabla.Columns.Add("PPF", Type.GetType("System.Int32"))
            tabla.Columns.Add("PEF", Type.GetType("System.Int32"))

            tabla.Columns.Add("GF", Type.GetType("System.Int32"))
            tabla.Columns.Add("GC", Type.GetType("System.Int32"))

            tabla.Columns.Add("GFC", Type.GetType("System.Int32"))
            tabla.Columns.Add("GCC", Type.GetType("System.Int32"))
            tabla.Columns.Add("GFF", Type.GetType("System.Int32"))
            tabla.Columns.Add("GCF", Type.GetType("System.Int32"))

            tabla.Columns.Add("GTF", Type.GetType("System.Int32"))
            tabla.Columns.Add("GTC", Type.GetType("System.Int32"))
            tabla.Columns.Add("GB", Type.GetType("System.Int32"))

            tabla.Columns.Add("C1", Type.GetType("System.Int32"))
            tabla.Columns.Add("C2", Type.GetType("System.Int32"))
            tabla.Columns.Add("C3", Type.GetType("System.Int32"))

            tabla.Columns.Add("VAR", Type.GetType("System.Int32"))

            tabla.Columns.Add("PDJ", Type.GetType("System.Int32"))
            tabla.Columns.Add("PDG", Type.GetType("System.Int32"))
            tabla.Columns.Add("PDP", Type.GetType("System.Int32"))
            tabla.Columns.Add("PDE", Type.GetType("System.Int32"))
            tabla.Columns.Add("PuestoDi", Type.GetType("System.Int32"))

            tabla.Columns.Add("PCJ", Type.GetType("System.Int32"))
            tabla.Columns.Add("PCG", Type.GetType("System.Int32"))
            tabla.Columns.Add("PCE", Type.GetType("System.Int32"))
            tabla.Columns.Add("PCP", Type.GetType("System.Int32"))
            tabla.Columns.Add("PuestoCo", Type.GetType("System.Int32"))

            tabla.Columns.Add("PuntosCo", Type.GetType("System.Int32"))

            tabla.Columns.Add("PuntosC", Type.GetType("System.Int32"))
            tabla.Columns.Add("PuntosF", Type.GetType("System.Int32"))
            tabla.Columns.Add("PST", Type.GetType("System.Int32"))


            tabla.Columns.Add("GTF_GTC", Type.GetType("System.Int32"))

            tabla.Columns.Add("GF_GC", Type.GetType("System.Int32"))

            ' This throws if tabla already belongs to a DataSet or if ds1 already has a table of
            ' that name. In that case False is returned, but the columns stay on tabla.
            ds1.Tables.Add(tabla)
        Catch ex As Exception
            bolControl = False
        End Try
        Return bolControl
    End Function


    ''' <summary>
    ''' Ensures ds1 holds a table named szTabla with the standings columns and no rows, either by
    ''' creating it or by reusing the existing one.
    ''' </summary>
    Sub CrearTablaCLF(ds1 As DataSet, szTabla As String)
        Dim bolExist As Boolean = False
        Dim i As Short

        ' Every table is checked, and the loop does not stop at the first match.
        For i = 0 To ds1.Tables.Count - 1
            If ds1.Tables(i).TableName = szTabla Then
                bolExist = True
            End If
        Next
        If bolExist = False Then
            Dim tableTmp1 As DataTable
            Try
                tableTmp1 = New DataTable(szTabla)
                ' The Boolean result is ignored, and AnadirCamposDataSetTabla catches its own
                ' exceptions. So this Catch only sees errors from the DataTable constructor, and a
                ' failed column build goes unlogged.
                AnadirCamposDataSetTabla(ds1, tableTmp1)
            Catch ex As Exception
                Modulos_Generales.WriteLog(ex.ToString)
            End Try

        Else
            Dim oTable1 As DataTable

            oTable1 = ds1.Tables(szTabla)
            ' Clearing the rows keeps the columns, so repeated calls reuse the same table rather
            ' than rebuilding it.
            oTable1.Rows.Clear()
        End If
    End Sub

    Sub PrepararDatasetClasificacion(ds1 As DataSet)
        Dim strTabla As String

        Try
            strTabla = "ClasificacionTmp"
            CrearTablaCLF(ds1, strTabla)
        Catch ex As Exception
            Modulos_Generales.WriteLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes nothing unless Datos_Param.idDebug is 1. The file name joins table and function, so
    ''' szTable "ClasificacionTmp" with nbFuncion "X" gives ClasificacionTmp_X.txt under the clf
    ''' folder. OpenMode.Output overwrites any earlier file.
    ''' </summary>
    Sub WriteToFileDataTable(nbFuncion As String, ds1 As DataSet, szTable As String)
        Dim strNbFichero As String
        Dim SzCadena As String
        Dim iFila, iColumn As Short


        If Datos_Param.idDebug = 1 Then
            Try
                strNbFichero = DiscoLocal & "\infofutbol\clf\" & szTable & "_" & nbFuncion & ".txt"
                If My.Computer.FileSystem.DirectoryExists(RutaLocal(DiscoLocal & "\infofutbol\clf")) = False Then
                    My.Computer.FileSystem.CreateDirectory(RutaLocal(DiscoLocal & "\infofutbol\clf"))
                End If

                'Escribir Cabecera
                FileOpen(10, RutaLocal(strNbFichero), OpenMode.Output)

                Dim tableTmp1 As DataTable

                tableTmp1 = ds1.Tables(szTable)


                SzCadena = ""
                For iColumn = 0 To tableTmp1.Columns.Count - 1
                    SzCadena &= tableTmp1.Columns(iColumn).ColumnName & vbTab
                Next

                PrintLine(10, SzCadena)

                Dim drw() As DataRow
                ' An empty filter selects all rows, sorted by Grupo then Puesto, so the table must
                ' have those two columns.
                drw = ds1.Tables(szTable).Select("", "Grupo, Puesto")

                ' For an empty table UBound returns -1, so the loop is skipped and only the header
                ' line is written.
                For iFila = 0 To UBound(drw)
                    SzCadena = ""
                    For iColumn = 0 To tableTmp1.Columns.Count - 1
                        ' DBNull cells print as "-". Other values are turned into trimmed text.
                        If IsDBNull(drw(iFila)(iColumn)) = False Then
                            SzCadena &= Trim(drw(iFila)(iColumn)) & vbTab
                        Else
                            SzCadena &= "-" & vbTab
                        End If

                    Next
                    PrintLine(10, SzCadena)
                Next

                FileClose(10)
            Catch ex As Exception
                ' The fixed file number 10 is closed on error too, so a later call can open it
                ' again.
                FileClose(10)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets every column of the row to "" for String columns and 0 for all others, so later reads
    ''' do not meet DBNull. In the schema from AnadirCamposDataSetTabla every non-string column is
    ''' Int32, so 0 fits each one. The row must belong to a table, because its columns are read
    ''' through wRow.Table.
    ''' </summary>
    Sub InicializarRow(wRow As DataRow)
        Dim i As Short
        Dim tpType As Type

        For i = 0 To wRow.Table.Columns.Count - 1
            tpType = wRow.Table.Columns(i).DataType
            If tpType.ToString = "System.String" Then
                wRow(i) = ""
            Else
                wRow(i) = 0
            End If
        Next
    End Sub

End Module
