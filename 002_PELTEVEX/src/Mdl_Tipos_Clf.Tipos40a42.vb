Imports DRANEVIK.Mdl_FuncionesXMLyMySQL

Partial Module Mdl_Tipos_Clf

#Region "CLASIFICACION POR TIPO --------------------------------------------------------------------- NO COMPLEM.TIEM."

#Region "ClasificacionTipo40 - TORNEO - ClasificacionArrastrePuntosYpartidosSinNoComentarios"

    ''' <summary>
    ''' Ranks each Grupo of the table in szTabla by points per game, then goal difference, then
    ''' goals for. Returns 0 for the alphabetical case, otherwise the result of
    ''' ClasificacionGolAverage.
    ''' </summary>
    Public Function ClasificacionTipo40(ByVal szTabla As String) As Integer

        Dim obj As Object
        Dim drWork() As DataRow
        Dim iFila As Integer
        Dim szFiltroYsort As String
        Dim szSort As String
        Dim vFases() As Integer
        Dim T As System.Data.DataTable
        Dim iCodFaseAnterior As Short
        Dim iPjPerdidos As Integer
        Dim Rival As String
        Dim i As Integer

        '03-III-2009
        '08-2010
        T = DsClasificacion.Tables(szTabla)
        ClasificacionTipo40 = 0       '0 : Sin error.

        ' A value of 0 means there is no previous phase, so this is the first phase and nothing is
        ' carried over.
        iCodFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        If iCodFaseAnterior <> 0 Then
            '--------------------------------------
            '--|SI NO ES LA 1ª FASE Y TIENE ANTERIOR|--
            '
            '-- HAY QUE SUMARLE AL EQUIPO LOS PUNTOS CONSEGUIDOS EN LA FASE ANTERIOR --
            '
            ' PASOS PARA SABERLO:
            ' 
            ' 1 - SACAR EL GRUPO DEL EQUIPO
            '--------------------------------
            szFiltroYsort = "idCompe = " & Trim(strCompe.idCompe)
            szFiltroYsort = szFiltroYsort & " AND CodFase = " & Trim(strClf.iCodFase)
            drWork = T.Select(szFiltroYsort)

            ' Only rows of the current phase receive points from the previous one. Select returns
            ' an empty array when nothing matches, and UBound -1 skips the loop.
            For iFila = 0 To UBound(drWork)
                '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'hay que obtener el Grupo de la clasificación anterior
                ' ARREGLO PARA QUE VAYA BIEN EN  CLASIFICACIONES DE COPA ENTRE LIGA Y COPA  - 17/07/2023
                '      VER BUCLE SIGUEINTE  ClasificacionPorPuntosConseguidosEnLaFase Mdl_Calculos.vb
                '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                Rival = ""
                Rival = GetRivalesDeUnaFase(strCompe.idCompe, drWork(iFila).Item("idEquipo"), iCodFaseAnterior, Trim(drWork(iFila).Item("Grupo")), 3)

                Call SumarPuntosFaseAnterior(drWork(iFila).Item("idEquipo"), iCodFaseAnterior, Rival)
            Next iFila

        Else
            '---------------------------------------------------------------------------------------------------------------
            For Each obj In T.Rows
                ' Points are scaled only when there is no previous phase. With carry-over, the
                ' points enter the per-game ratio below unscaled.
                obj("Puntos") = obj("Puntos") * 100
            Next
        End If
        '---------------------------------------------------------------------------------------------------------------
        If strClf.iJorFin = 0 And iCodFaseAnterior = 0 Then
            '   Si No hay partidos y no es Arrastre, ordenar por orden alfabético
            Call OrdenarPorOrdenAlfabetico(szTabla)
            ' This exit is taken only when iJorFin is 0 and there is no previous phase. With
            ' carry-over, the table is still ranked before any game is played.
            ClasificacionTipo40 = 0
            Exit Function
        End If

        iPjPerdidos = 0
        '--|CALCULO DE + Y -
        For Each obj In T.Rows
            obj("GF_GC") = obj("GF") - obj("GC")
        Next
        ' -----------------------------------
        Try
            '-- PG_PP
            T.Columns.Add("PG_PP", System.Type.GetType("System.Int32"))

        Catch eX As Exception
        End Try
        ' PG_PP is filled in here but is not one of the sort keys below.
        For Each obj In T.Rows
            obj("PG_PP") = obj("PG") - obj("PP")
        Next

        ' Adding a column whose name already exists throws DuplicateNameException. The empty Catch
        ' lets a table that already has PUNdivPJ be reused.
        Try
            '-- PUNdivPJ
            T.Columns.Add("PUNdivPJ", System.Type.GetType("System.Int32"))
        Catch eX As Exception
        End Try
        For Each obj In T.Rows
            If obj("PJ") > 0 Then
                ' The ratio is scaled by 1000 and truncated by integer division, so three decimals
                ' survive in an Int32. For example, Puntos 700 after the x100 step and PJ 3 give
                ' (700 * 1000) \ 3 = 233333.
                obj("PUNdivPJ") = (obj("Puntos") * 1000) \ obj("PJ")
                ' Puntos is overwritten by the ratio, so the Puntos DESC sort below ranks by
                ' points per game, not by total points.
                obj("Puntos") = obj.Item("PUNdivPJ")
            Else
                ' A team with no games gets 0 for both values, so it sorts below any team with
                ' earned points.
                obj("PUNdivPJ") = 0
                obj("Puntos") = obj.Item("PUNdivPJ")
            End If
        Next

        ' ORDEN PRINCIPAL CLASIFICACION, 
        Dim vGrupos As IEnumerable(Of String)
        ' Positions restart at 1 for every distinct Grupo value.
        vGrupos = (From table1 In T
                   Select table1.Field(Of String)("Grupo")).Distinct

        For iFila = 0 To vGrupos.Count - 1
            Try
                '------------------------------------
                szFiltroYsort = "idCompe = " & Trim(strCompe.idCompe)
                szFiltroYsort = szFiltroYsort & " AND Grupo ='" & Trim(vGrupos(iFila)) & "'"

                ' idEquipo is the last key, so teams tied on every figure still get a fixed,
                ' repeatable order. Ties between teams are left to the gol-average pass
                ' afterwards.
                szSort = "Puntos DESC, GF_GC DESC, GF DESC, " & " idEquipo"
                drWork = T.Select(szFiltroYsort, szSort)

                ' ASIGNAR POSICIONES a TODO EL MISMO GRUPO - PJ es la misma, PG   , los puntos...
                '    A la mayoría de temporadas...
                '
                Dim Puesto As Integer = 1
                ' Positions run 1 to N within the group, and tied teams never share a Puesto.
                For iFilas = 0 To UBound(drWork)
                    '   Los puntos SIEMPRE son iguales al Ganar 2 y Perder 0
                    '-- Si hay 2 equipos EmpaTraAllC1 quiza en un caso puedan ir con PUNdivPJ
                    drWork(iFilas).Item("Puesto") = Puesto
                    Puesto = Puesto + 1
                Next iFilas
            Catch ex As Exception
                MensajeError = "ClasificacionTipo40, " & ex.ToString
                Call WriteLog(ex.ToString)
                ' A failing group records 10000, but the loop goes on with the remaining groups.
                ClasificacionTipo40 = 10000
            End Try
        Next iFila

        '------------------------------------------------------
        'SEGUNDO ORDENACION: EN CASO DE QUE 2 EQUIPOS DEL MISMO GRUPO ESTÉN EMPATADOS ENTRE SÍ
        '------------------------------------------------------------
        i = ClasificacionGolAverage(szTabla, 0)
        ' The gol-average result becomes the return value, unless a group above set 10000.
        If ClasificacionTipo40 = 0 Then ClasificacionTipo40 = i

    End Function
#End Region

#Region "ClasificacionTipo41 - SELECCIONES - ClasificacionArrastrePuntosYpartidosSinNoComentarios"

    ''' <summary>
    ''' Works like ClasificacionTipo40 but keeps total Puntos with no x100 or per-game step. It has
    ''' no alphabetical exit for iJorFin = 0, and it carries over goal difference as well as points.
    ''' </summary>
    Public Function ClasificacionTipo41(ByVal szTabla As String) As Integer

        Dim obj As Object
        Dim drWork() As DataRow
        Dim iFila As Integer
        Dim szFiltroYsort As String
        Dim szSort As String
        Dim vFases() As Integer
        Dim T As System.Data.DataTable
        Dim iCodFaseAnterior As Short
        Dim iPjPerdidos As Integer
        Dim Rival As String


        '03-III-2009
        '08-2010
        T = DsClasificacion.Tables(szTabla)
        ClasificacionTipo41 = 0    'Sin error.

        iCodFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        If iCodFaseAnterior <> 0 Then
            '--------------------------------------
            '--|SI NO ES LA 1ª FASE Y TIENE ANTERIOR|--
            '
            '-- HAY QUE SUMARLE AL EQUIPO LOS PUNTOS CONSEGUIDOS EN LA FASE ANTERIOR --
            '
            ' PASOS PARA SABERLO:
            ' 
            ' 1 - SACAR EL GRUPO DEL EQUIPO
            '--------------------------------
            szFiltroYsort = "idCompe = " & Trim(strCompe.idCompe)
            szFiltroYsort = szFiltroYsort & " AND CodFase = " & Trim(strClf.iCodFase)
            drWork = T.Select(szFiltroYsort)

            For iFila = 0 To UBound(drWork)
                '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'hay que obtener el Grupo de la clasificación anterior
                ' ARREGLO PARA QUE VAYA BIEN EN  CLASIFICACIONES DE COPA ENTRE LIGA Y COPA  - 17/07/2023
                '      VER BUCLE SIGUEINTE  ClasificacionPorPuntosConseguidosEnLaFase Mdl_Calculos.vb
                '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                Rival = GetRivalesDeUnaFase(strCompe.idCompe, drWork(iFila).Item("idEquipo"), iCodFaseAnterior, Trim(drWork(iFila).Item("Grupo")), 1)

                Call SumarPuntosFaseAnterior(drWork(iFila).Item("idEquipo"), iCodFaseAnterior, Rival)
                ' Goal difference from the previous phase is added for the same Rival set used for
                ' the points above.
                SumarPuntosDiferenciaGolesFaseAnterior(drWork(iFila).Item("idEquipo"), iCodFaseAnterior, Rival)

            Next iFila

        End If
        '----------------------------------------------------------------------------------------------
        '--|CALCULO DE + Y -
        For Each obj In T.Rows
            obj("GF_GC") = obj("GF") - obj("GC")
        Next

        ' This is called once for the whole table, after GF_GC has been filled for every row.
        SumarPuntosDiferenciaGoles()

        ' ORDEN PRINCIPAL CLASIFICACION, 
        Dim vGrupos As IEnumerable(Of String)
        vGrupos = (From table1 In T
                   Select table1.Field(Of String)("Grupo")).Distinct

        For iFila = 0 To vGrupos.Count - 1
            Try
                '------------------------------------
                szFiltroYsort = "idCompe = " & Trim(strCompe.idCompe)
                szFiltroYsort = szFiltroYsort & " AND Grupo ='" & Trim(vGrupos(iFila)) & "'"

                szSort = "Puntos DESC , GF_GC DESC, GF DESC, idEquipo"
                drWork = T.Select(szFiltroYsort, szSort)

                ' ASIGNAR POSICIONES a TODO EL MISMO GRUPO - PJ es la misma, PG   , los puntos...
                '    A la mayoría de temporadas...
                '
                Dim Puesto As Integer = 1
                For iFilas = 0 To UBound(drWork)
                    '   Los puntos SIEMPRE son iguales al Ganar 2 y Perder 0
                    '-- Si hay 2 equipos EmpaTraAllC1 quiza en un caso puedan ir con PUNdivPJ
                    drWork(iFilas).Item("Puesto") = Puesto
                    Puesto = Puesto + 1
                Next iFilas
            Catch ex As Exception
                MensajeError = "ClasificacionTipo41, " & ex.ToString
                Call WriteLog(ex.ToString)
                ClasificacionTipo41 = 10000
            End Try
        Next iFila

        '------------------------------------------------------
        'SEGUNDO ORDENACION: EN CASO DE QUE 2 EQUIPOS DEL MISMO GRUPO ESTÉN EMPATADOS ENTRE SÍ
        '------------------------------------------------------------
        Dim iGolAverage As Integer = ClasificacionGolAverageSelecciones(szTabla, 0)
        ' The return value comes from ClasificacionGolAverageSelecciones, unless a failing group
        ' set 10000.
        If ClasificacionTipo41 = 0 Then ClasificacionTipo41 = iGolAverage

    End Function
#End Region

#Region "ClasificacionTipo42 - TRES PUNTOS - ClasificacionArrastrePuntosYpartidosSinNoComentarios"
    ''' <summary>
    ''' Ranks first by PUNdivPJ and only then by total Puntos, which stays unscaled here.
    ''' </summary>
    Public Function ClasificacionTipo42(ByVal szTabla As String) As Integer

        Dim obj As Object
        Dim objFila As Object
        Dim drWork() As DataRow
        Dim iFila As Integer
        Dim szFiltroYsort As String
        Dim szSort As String
        Dim vFases() As Integer
        Dim T As System.Data.DataTable
        Dim iCodFaseAnterior As Short
        Dim iPjPerdidos As Integer
        Dim Rival As String
        Dim curGrupos As IEnumerable(Of String)

        '03-III-2009
        '08-2010
        T = DsClasificacion.Tables(szTabla)
        ClasificacionTipo42 = 0       '0 : Sin error.

        iCodFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        If iCodFaseAnterior <> 0 Then
            '--------------------------------------
            '--|SI NO ES LA 1ª FASE Y TIENE ANTERIOR|--
            '
            '-- HAY QUE SUMARLE AL EQUIPO LOS PUNTOS CONSEGUIDOS EN LA FASE ANTERIOR --
            '
            ' PASOS PARA SABERLO:
            ' 
            ' 1 - SACAR EL GRUPO DEL EQUIPO
            '--------------------------------
            szFiltroYsort = "idCompe = " & Trim(strCompe.idCompe)
            szFiltroYsort = szFiltroYsort & " AND CodFase = " & Trim(strClf.iCodFase)
            drWork = T.Select(szFiltroYsort)

            For iFila = 0 To UBound(drWork)
                '-----------------------------------------------------------
                '
                Rival = GetRivalesDeUnaFase(strCompe.idCompe, drWork(iFila).Item("idEquipo"), iCodFaseAnterior, "", 3)


                Call SumarPuntosFaseAnterior(drWork(iFila).Item("idEquipo"), iCodFaseAnterior, Rival)
            Next iFila
            '---------------------------------------------------------------------------
        End If

        ' Unlike ClasificacionTipo40, this exit does not check for a previous phase. With iJorFin
        ' 0 the table is ordered alphabetically even after carry-over points were added.
        If strClf.iJorFin = 0 Then
            '   Si No hay partidos jugados, ordenar por orden alfabético
            Call OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo42 = 0
            Exit Function
            '
        End If


        '-------------------------

        '--|CALCULO DE + Y -
        For Each obj In T.Rows
            obj("GF_GC") = obj("GF") - obj("GC")
        Next
        ' ------------- PUNdivPJ

        Try
            ' An existing PUNdivPJ column makes Add throw, and the empty Catch keeps that column.
            T.Columns.Add("PUNdivPJ", System.Type.GetType("System.Int32"))

        Catch eX As Exception
        End Try
        For Each obj In T.Rows
            If obj("PJ") > 0 Then
                ' For example, 7 points in 3 games gives (7 * 1000) \ 3 = 2333. Puntos itself is
                ' not replaced, so total points break ties in the ratio.
                obj("PUNdivPJ") = (obj("Puntos") * 1000) \ obj("PJ")
            Else
                ' Teams with no games get 0 and sort after any team with a positive ratio.
                obj("PUNdivPJ") = 0
            End If
        Next
        '------------------------------------------------------
        Dim iPuesto As Integer = 0
        Dim vGrupos As IEnumerable(Of String)
        vGrupos = (From table1 In T
                   Select table1.Field(Of String)("Grupo")).Distinct

        For iFila = 0 To vGrupos.Count - 1
            Try
                '------------------------------------
                szFiltroYsort = "idCompe = " & Trim(strCompe.idCompe)
                szFiltroYsort = szFiltroYsort & " AND Grupo ='" & Trim(vGrupos(iFila)) & "'"
                '------------------------------------------
                szSort = "PUNdivPJ DESC , Puntos DESC, GF_GC DESC , GF DESC, idEquipo"
                drWork = T.Select(szFiltroYsort, szSort)
                '
                ' ASIGNAR POSICIONES a TODO EL MISMO GRUPO - PJ es la misma, PG   , los puntos...
                '    A la mayoría de temporadas...
                '
                Dim Puesto As Integer = 1
                For iFilas = 0 To UBound(drWork)
                    '   Los puntos SIEMPRE son iguales al Ganar 2 y Perder 0
                    '-- Si hay 2 equipos EmpaTraAllC1 quiza en un caso puedan ir con PUNdivPJ
                    drWork(iFilas).Item("Puesto") = Puesto
                    Puesto = Puesto + 1
                    '
                Next iFilas

            Catch ex As Exception
                MensajeError = "ClasificacionTipo42, " & ex.ToString
                Call WriteLog(ex.ToString)
                ClasificacionTipo42 = 10000
            End Try
        Next iFila
        If ClasificacionTipo42 = 0 Then ClasificacionTipo42 = iPuesto
    End Function
#End Region
'-----------------------------------------
#End Region
End Module
