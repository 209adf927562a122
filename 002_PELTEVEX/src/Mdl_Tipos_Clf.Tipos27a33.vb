' Computes standings for one table of DsClasificacion by giving each row of the current
' competition a 1-based Puesto under a sport-specific order. Every function follows the same path.
' If strClf.iJorFin is 0, the table is only put in alphabetical order and 0 is returned. Otherwise
' GF_GC is recomputed for every row, rows are picked with DataTable.Select using a filter on
' strCompe.idCompe and a sort string, and the resulting array is numbered in order. Some variants
' rank each distinct Grupo separately, and some first run helper routines that prepare columns or
' adjust points; each returns 0, or 10000 after logging when an exception is caught.
Partial Module Mdl_Tipos_Clf
	''' <summary>
	''' Clasificacion por: 1 = Puntos, 2 = GA, 3 = GF. No divide en grupos
    ''' Rugby 
	''' </summary>
    ''' <param name="szTabla">Tabla a utilizar</param>
    Public Function ClasificacionTipo27(ByVal szTabla As String) As Integer

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow

        Dim iPuesto As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer

        Dim szRowFilter As String, szSort As String

        Dim cTotPuntos As Double

        objTabla = DsClasificacion.Tables(szTabla)
        ' The result stays 0 unless a Catch sets 10000, and in that case the exception text is
        ' also left in MensajeError and written to the log.
        ClasificacionTipo27 = 0
        
        ' With no final matchday (iJorFin 0) nothing is ranked: rows get alphabetical order and no
        ' Puesto numbering happens here.
        If (strClf.iJorFin = 0) Then
            OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo27 = 0

            Exit Function
        End If
        
        Try

            ' GF_GC is rebuilt on every call for every row in the table, not just the filtered
            ' competition; for example GF 30 and GC 18 give 12. A row whose values cannot be
            ' subtracted raises an exception, which the Catch below turns into 10000.
            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next

            ' idCompe is concatenated unquoted into the filter, and no Grupo condition is added,
            ' so every group of the competition is ranked together as one list.
            szRowFilter = "idCompe = " & Trim(strCompe.idCompe)

            ' Ties on points fall to goal difference, then goals for; idEquipo closes the sort, so
            ' rows are always in a fixed order and positions run 1 to n with no shared places.
            szSort = "Puntos DESC, GF_GC DESC , GF DESC,  idEquipo"
            aFilasMod = objTabla.Select(szRowFilter, szSort)

           
            iPuesto = 1
            ' Positions follow the array order exactly; an empty selection gives UBound -1, so the
            ' loop body never runs.
            For iPos = 0 To UBound(aFilasMod, 1)
                aFilasMod(iPos).Item("Puesto") = iPuesto
                iPuesto = iPuesto + 1
            Next

            ' Runs only after every selected row has received its Puesto.
            iErr = ClasificacionGolAverage(szTabla, 0)
            
        Catch ex As Exception

            MensajeError = "ClasificacionTipo27, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo27 = 10000
        End Try

    End Function

    ''' <summary>
    ''' Ranks each group separately, breaking ties on points by wins (PG) before goal difference and
    ''' goals for.
    ''' </summary>
    Public Function ClasificacionTipo28(ByVal szTabla As String) As Integer

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow


        Dim iPuesto As Integer, iPosGrupo As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer
        Dim cTotPuntos As Integer

        Dim szRowFilter As String, szSort As String
        Dim objGrupos As IEnumerable(Of String)

        objTabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo28 = 0
        
        If (strClf.iJorFin = 0) Then
            OrdenarPorOrdenAlfabetico(szTabla)
            
            ClasificacionTipo28 = 0

            Exit Function
        End If
        
        Try

            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next


            ' Distinct Grupo values come from all rows whatever their idCompe; a group with no row
            ' in the current competition simply selects an empty array.
            objGrupos = (From row In objTabla Select CStr(row!Grupo)).Distinct()

            ' objGrupos is a deferred query, so Count and each index into it enumerate the table
            ' again.
            For iPosGrupo = 0 To objGrupos.Count - 1 Step 1

                ' This inner Try lets one failing group log and set 10000 while the loop goes on
                ' to rank the remaining groups.
                Try


                    szRowFilter = "idCompe = " & Trim(strCompe.idCompe)
                    ' Single quotes in the group name are doubled so the value stays a valid
                    ' string literal inside the Select filter.
                    szRowFilter = szRowFilter & " AND Grupo ='" & Trim(objGrupos(iPosGrupo)).Replace("'", "''") & "'"

                    ' Example: two teams on 10 points with PG 4 and PG 3 are placed 1 and 2
                    ' whatever their goal difference.
                    szSort = "Puntos DESC , PG DESC, GF_GC DESC, GF DESC,  idEquipo"
                    aFilasMod = objTabla.Select(szRowFilter, szSort)


                    iPuesto = 1
                    For iPos = 0 To UBound(aFilasMod, 1)
                        aFilasMod(iPos).Item("Puesto") = iPuesto
                        iPuesto = iPuesto + 1
                    Next

                Catch ex As Exception

                    MensajeError = "ClasificacionTipo28, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo28 = 10000
                End Try


            Next

        Catch ex As Exception

            MensajeError = "ClasificacionTipo28, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo28 = 10000
        End Try


    End Function

    ''' <summary>
    ''' Fútbol 11: Como el 8 pero sin PxGF y sí -x perder prórroga/penaltys y +x ganar prórroga/penaltys
    ''' </summary>
    ''' <param name="szTabla"></param>
	Public Function ClasificacionTipo29(ByVal szTabla As String) As Integer

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow


        Dim iPuesto As Integer
        Dim iPosGrupo As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer
        Dim cTotPuntos As Integer

        Dim szRowFilter As String, szSort As String
        Dim objGrupos As IEnumerable(Of String)

        objTabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo29 = 0
        
        If (strClf.iJorFin = 0) Then

            OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo29 = 0

            Exit Function

        End If

        
        ' Both point adjustments use the phase and matchday range in strClf and run before the
        ' Try, so an exception from them is not caught here. They must come before the Select
        ' because its sort reads Puntos.
        SumarPuntosPorPerderProrrogaPenaltys(szTabla, strClf.iCodFase, strClf.iJorIni, strClf.iJorFin)
        RestarPuntosPorGanarProrrogaPenaltys(szTabla, strClf.iCodFase, strClf.iJorIni, strClf.iJorFin)

        Try

            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next

            objGrupos = (From row In objTabla Select CStr(row!Grupo)).Distinct()

            For iPosGrupo = 0 To objGrupos.Count - 1 Step 1
                Try

                    szRowFilter = "idCompe = " & Trim(strCompe.idCompe)
                    szRowFilter = szRowFilter & " AND Grupo ='" & Trim(objGrupos(iPosGrupo)).Replace("'", "''") & "'"

                    ' Same tie-break order as Tipo27, but applied within each group, and no wins
                    ' criterion.
                    szSort = "Puntos DESC , GF_GC DESC, GF DESC,  idEquipo"
                    aFilasMod = objTabla.Select(szRowFilter, szSort)


                    iPuesto = 1
                    For iPos = 0 To UBound(aFilasMod, 1)
                        aFilasMod(iPos).Item("Puesto") = iPuesto
                        iPuesto = iPuesto + 1
                    Next

                Catch ex As Exception

                    MensajeError = "ClasificacionTipo29, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo29 = 10000
                End Try


            Next

        Catch ex As Exception

            MensajeError = "ClasificacionTipo29, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo29 = 10000
        End Try

    End Function


    ''' <summary>
    ''' Usado en balonmano: Puntos, PG, GF_GC, GF (clasificación global)
    ''' </summary>
    ''' <param name="szTabla">Tabla a ordenar</param>
    Public Function ClasificacionTipo30(ByVal szTabla As String) As Integer

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow

        Dim iPuesto As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer

        Dim szRowFilter As String, szSort As String

        Dim cTotPuntos As Double

        objTabla = DsClasificacion.Tables(szTabla)
        ClasificacionTipo30 = 0

        If (strClf.iJorFin = 0) Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo30 = 0
            Exit Function
        End If

        Try
            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next


            szRowFilter = "idCompe = " & Trim(strCompe.idCompe)
            ' Unlike Tipo28 there is no group split: the whole competition forms one ranking, with
            ' PG checked right after points.
            szSort = "Puntos DESC, PG DESC, GF_GC DESC , GF DESC,  idEquipo"

            aFilasMod = objTabla.Select(szRowFilter, szSort)

            iPuesto = 1
            For iPos = 0 To UBound(aFilasMod, 1)
                aFilasMod(iPos).Item("Puesto") = iPuesto
                iPuesto = iPuesto + 1
            Next

        Catch ex As Exception

            MensajeError = "ClasificacionTipo30, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo30 = 10000
        End Try


    End Function

    ''' <summary>
    ''' Ranks each group; on equal points, fewer games played wins, so 12 points from 5 games place
    ''' above 12 points from 6.
    ''' </summary>
    Public Function ClasificacionTipo31(ByVal szTabla As String) As Integer

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow

        Dim iPuesto As Integer, iPosGrupo As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer

        Dim szRowFilter As String, szSort As String
        Dim objGrupos As IEnumerable(Of String)

        objTabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo31 = 0

        If (strClf.iJorFin = 0) Then

            OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo31 = 0

            Exit Function

        End If
        
        ' CalcularCocienteGeneral runs before the Try, so an exception from it leaves the function
        ' without the 10000 code being set.
        Call CalcularCocienteGeneral(szTabla)

        Try

            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next

            objGrupos = (From row In objTabla Select CStr(row!Grupo)).Distinct()


            For iPosGrupo = 0 To objGrupos.Count - 1 Step 1

                Try

                    szRowFilter = "idCompe = " & Trim(strCompe.idCompe)

                    szRowFilter = szRowFilter & " AND Grupo ='" & Trim(objGrupos(iPosGrupo)).Replace("'", "''") & "'"

                    ' PJ carries no DESC, so it sorts ascending, which is what puts the team with
                    ' fewer games first.
                    szSort = "Puntos DESC , PJ, GF_GC DESC, GF DESC,  idEquipo"

                    aFilasMod = objTabla.Select(szRowFilter, szSort)

                    iPuesto = 1
                    For iPos = 0 To UBound(aFilasMod, 1)
                        aFilasMod(iPos).Item("Puesto") = iPuesto
                        iPuesto = iPuesto + 1
                    Next

                Catch ex As Exception

                    MensajeError = "ClasificacionTipo31, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo31 = 10000
                End Try


            Next

        Catch ex As Exception

            MensajeError = "ClasificacionTipo31, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo31 = 10000
        End Try


    End Function

    ''' <summary>
    ''' Ranks the whole competition as Tipo27 does, but uses C2, ascending, as the first tie-break
    ''' after points.
    ''' </summary>
    Public Function ClasificacionTipo32(ByVal szTabla As String) As Integer
        ' Como la 27 + coeficiente

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow

        Dim iPuesto As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer

        Dim szRowFilter As String, szSort As String

        Dim cTotPuntos As Double

        objTabla = DsClasificacion.Tables(szTabla)

        If (strClf.iJorFin = 0) Then

            OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo32 = 0

            Exit Function

        End If

        ClasificacionTipo32 = 0    
        Try
            ' Both quotient routines run inside the Try and before the Select, so any column they
            ' write is in place when the sort reads C2, and their exceptions are caught.
            Call CalcularCocienteGeneral(szTabla)
            Call CalcularCocientePuntos(szTabla)

            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next

            szRowFilter = "idCompe = " & Trim(strCompe.idCompe)
            szSort = "Puntos DESC, C2, GF_GC DESC , GF DESC,  idEquipo"
            aFilasMod = objTabla.Select(szRowFilter, szSort)

            iPuesto = 1
            For iPos = 0 To UBound(aFilasMod, 1)
                aFilasMod(iPos).Item("Puesto") = iPuesto
                iPuesto = iPuesto + 1
            Next

            ' Runs only after the whole competition has been numbered.
            iErr = ClasificacionGolAverage(szTabla, 0)
           
        Catch ex As Exception

            MensajeError = "ClasificacionTipo32, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo32 = 10000
        End Try


    End Function
    
    ''' <summary>
    ''' Ranks within each group by points, then GF_GC, then the games difference GTF_GTC; goals for
    ''' are not used as a tie-break here.
    ''' </summary>
    Public Function ClasificacionTipo33(ByVal szTabla As String) As Integer

        ' Como la 31 pero añadiendo Juegos a favor y juegos en contra

        Dim objTabla As Data.DataTable
        Dim objFila As Object
        Dim aFilasMod() As Data.DataRow

        Dim iPuesto As Integer, iPosGrupo As Integer, iPos As Integer, iNumFilas As Integer, iErr As Integer
        Dim cTotPuntos As Double

        Dim szRowFilter As String, szSort As String
        Dim objGrupos As IEnumerable(Of String)

        objTabla = DsClasificacion.Tables(szTabla)

        If (strClf.iJorFin = 0) Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo33 = 0
            Exit Function
        End If
        ClasificacionTipo33 = 0

        Try

            ' TenisGetJuegos runs first, ahead of the loop that reads GTF and GTC.
            Call TenisGetJuegos(szTabla)
      
            For Each objFila In objTabla.Rows
                objFila("GF_GC") = objFila("GF") - objFila("GC")
            Next


            For Each objFila In objTabla.Rows
                ' Games difference is derived the same way as goal difference; for example GTF 40
                ' and GTC 33 give 7.
                objFila("GTF_GTC") = objFila("GTF") - objFila("GTC")
            Next


            objGrupos = (From row In objTabla Select CStr(row!Grupo)).Distinct()


            For iPosGrupo = 0 To objGrupos.Count - 1 Step 1

                Try

                    szRowFilter = "idCompe = " & Trim(strCompe.idCompe)
                    szRowFilter = szRowFilter & " AND Grupo ='" & Trim(objGrupos(iPosGrupo)).Replace("'", "''") & "'"
                    ' Example: two teams level on points and GF_GC, with GTF_GTC of 7 and 3, are
                    ' placed in that order.
                    szSort = "Puntos DESC , GF_GC DESC, GTF_GTC DESC,  idEquipo"
                    aFilasMod = objTabla.Select(szRowFilter, szSort)


                    iPuesto = 1
                    For iPos = 0 To UBound(aFilasMod, 1)
                        aFilasMod(iPos).Item("Puesto") = iPuesto
                        iPuesto = iPuesto + 1
                    Next

                Catch ex As Exception

                    MensajeError = "ClasificacionTipo33, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo33 = 10000
                End Try


            Next

        Catch ex As Exception

            MensajeError = "ClasificacionTipo33, " & ex.ToString
            WriteLog(ex.ToString)
            ClasificacionTipo33 = 10000
        End Try


    End Function
End Module
