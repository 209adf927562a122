Imports System.Data.Odbc

''' <summary>
''' Clasificacion por conferencias (tipo 4). La conferencia es el primer caracter de Grupo ('1x'
''' Este, '2x' Oeste) y la division el Grupo entero.
''' </summary>
Partial Module Mdl_Calculos

    ''' <summary>
    ''' Partidos jugados, ganados, empatados y perdidos de cada equipo contra los de su
    ''' conferencia (PCJ, PCG, PCE, PCP) y de su division (PDJ, PDG, PDE, PDP), con los mismos
    ''' partidos que los calculos generales.
    ''' </summary>
    Public Sub CalculoPartidosJugadosEnConferencia(ByVal szTabla As String)
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)
        Dim dtPartidos As New DataTable
        Dim sSql As String

        sSql = "SELECT idLoc, idVis, ResLoc, ResVis FROM Calendario WHERE idCompe = ? AND CodFase = ? AND Jornada >= ? AND Jornada <= ?"
        If Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
            sSql = sSql & " AND idEstado = 7"
        Else
            sSql = sSql & " AND idEstado > 0 AND idEstado <= 7"
        End If
        Using oAdapter As New OdbcDataAdapter(sSql, DatosGenerales.odbcMySQL)
            oAdapter.SelectCommand.Parameters.AddWithValue("@idCompe", strCompe.idCompe)
            oAdapter.SelectCommand.Parameters.AddWithValue("@CodFase", strClf.iCodFase)
            oAdapter.SelectCommand.Parameters.AddWithValue("@JorIni", strClf.iJorIni)
            oAdapter.SelectCommand.Parameters.AddWithValue("@JorFin", strClf.iJorFin)
            oAdapter.Fill(dtPartidos)
        End Using

        For Each drEquipo As DataRow In dt.Rows
            For Each sCol As String In {"PCJ", "PCG", "PCE", "PCP", "PDJ", "PDG", "PDE", "PDP"}
                drEquipo.Item(sCol) = 0
            Next
        Next

        For Each drPartido As DataRow In dtPartidos.Rows
            Dim vLoc() As DataRow = dt.Select("idEquipo = " & Trim(drPartido.Item("idLoc")))
            Dim vVis() As DataRow = dt.Select("idEquipo = " & Trim(drPartido.Item("idVis")))
            If vLoc.Length > 0 AndAlso vVis.Length > 0 AndAlso Not IsDBNull(drPartido.Item("ResLoc")) AndAlso Not IsDBNull(drPartido.Item("ResVis")) Then
                Dim sGrupoLoc As String = Trim(vLoc(0).Item("Grupo"))
                Dim sGrupoVis As String = Trim(vVis(0).Item("Grupo"))
                Dim iDif As Integer = Math.Sign(CInt(drPartido.Item("ResLoc")) - CInt(drPartido.Item("ResVis")))
                If Left(sGrupoLoc, 1) = Left(sGrupoVis, 1) Then
                    SumarPartidoConferencia(vLoc(0), "PC", iDif)
                    SumarPartidoConferencia(vVis(0), "PC", -iDif)
                End If
                If sGrupoLoc = sGrupoVis Then
                    SumarPartidoConferencia(vLoc(0), "PD", iDif)
                    SumarPartidoConferencia(vVis(0), "PD", -iDif)
                End If
            End If
        Next
    End Sub

    ' iDif 1 ganado, 0 empatado, -1 perdido.
    Private Sub SumarPartidoConferencia(ByVal drEquipo As DataRow, ByVal sPrefijo As String, ByVal iDif As Integer)
        drEquipo.Item(sPrefijo & "J") = drEquipo.Item(sPrefijo & "J") + 1
        Select Case iDif
            Case 1 : drEquipo.Item(sPrefijo & "G") = drEquipo.Item(sPrefijo & "G") + 1
            Case 0 : drEquipo.Item(sPrefijo & "E") = drEquipo.Item(sPrefijo & "E") + 1
            Case Else : drEquipo.Item(sPrefijo & "P") = drEquipo.Item(sPrefijo & "P") + 1
        End Select
    End Sub

    ''' <summary>
    ''' C2: partidos ganados en la division por 1000 entre jugados en la division.
    ''' </summary>
    Public Sub CalcularCocienteDivision(ByVal szTabla As String)
        For Each drEquipo As DataRow In DsClasificacion.Tables(szTabla).Rows
            drEquipo.Item("C2") = If(drEquipo.Item("PDJ") > 0, (drEquipo.Item("PDG") * 1000) \ drEquipo.Item("PDJ"), 0)
        Next
    End Sub

    ''' <summary>
    ''' C3: partidos ganados en la conferencia por 1000 entre jugados en la conferencia.
    ''' </summary>
    Public Sub CalcularCocienteConferencia(ByVal szTabla As String)
        For Each drEquipo As DataRow In DsClasificacion.Tables(szTabla).Rows
            drEquipo.Item("C3") = If(drEquipo.Item("PCJ") > 0, (drEquipo.Item("PCG") * 1000) \ drEquipo.Item("PCJ"), 0)
        Next
    End Sub

    ''' <summary>
    ''' Ordena por cociente general (C1), puntos, conferencia (C3), division (C2) y diferencia de
    ''' tantos (GF - GC; el tipo 4 no rellena GF_GC). Puesto y PuestoDi son el puesto en el Grupo
    ''' (division), PuestoCo el puesto en la conferencia, y GB los partidos por detras del primero
    ''' del Grupo por 100.
    ''' </summary>
    Public Sub ClasificarConferencias(ByVal szTabla As String)
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)
        Dim dicPuestoCo As New Dictionary(Of String, Integer)
        Dim dicPuestoDi As New Dictionary(Of String, Integer)
        Dim dicPrimero As New Dictionary(Of String, DataRow)

        For Each drEquipo As DataRow In dt.Select("idCompe = " & Trim(strCompe.idCompe)).OrderByDescending(Function(r) r("C1")).ThenByDescending(Function(r) r("Puntos")).ThenByDescending(Function(r) r("C3")).ThenByDescending(Function(r) r("C2")).ThenByDescending(Function(r) r("GF") - r("GC")).ThenByDescending(Function(r) r("GF")).ThenBy(Function(r) r("idEquipo"))
            Dim sGrupo As String = Trim(drEquipo.Item("Grupo"))
            Dim sConferencia As String = Left(sGrupo, 1)
            dicPuestoCo(sConferencia) = If(dicPuestoCo.ContainsKey(sConferencia), dicPuestoCo(sConferencia), 0) + 1
            dicPuestoDi(sGrupo) = If(dicPuestoDi.ContainsKey(sGrupo), dicPuestoDi(sGrupo), 0) + 1
            If Not dicPrimero.ContainsKey(sGrupo) Then dicPrimero(sGrupo) = drEquipo
            drEquipo.Item("PuestoCo") = dicPuestoCo(sConferencia)
            drEquipo.Item("PuestoDi") = dicPuestoDi(sGrupo)
            drEquipo.Item("Puesto") = dicPuestoDi(sGrupo)
            drEquipo.Item("GB") = ((dicPrimero(sGrupo).Item("PG") - drEquipo.Item("PG")) + (drEquipo.Item("PP") - dicPrimero(sGrupo).Item("PP"))) * 100 \ 2
        Next
    End Sub

End Module
