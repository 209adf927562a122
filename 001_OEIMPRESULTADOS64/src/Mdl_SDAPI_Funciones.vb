Imports System.Xml

''' <summary>
''' Funciones de SDAPI y NBA que usan Mdl_SDAPI, Mdl_SDAPI3, Mdl_Stats, Mdl_GSM y
''' Mdl_Clasificaciones_SDAPI. Nodos del partido que se leen aqui (ademas de los que leen ellos):
''' matchInfo/stage@id@name, matchInfo/series@name, liveData/matchDetails@period,
''' liveData/matchDetails/scores/{total,et,pen}@home@away y
''' liveData/matchDetails/periods/period@home@away (en orden).
''' </summary>
Module Mdl_SDAPI_Funciones

    Public Sub ResetStrParSDAPI()
        strParSDAPI = New STR_PAR_SDAPI
        With strParSDAPI
            .game_id = "" : .home_team = "" : .away_team = "" : .home_team_id = "" : .away_team_id = ""
            .home_score = "" : .away_score = "" : .nbLoc = "" : .nbVis = "" : .Loc = "" : .Vis = ""
            .idLoc = -1 : .idVis = -1 : .CodFase = -1 : .dateUTC = "" : .status = "" : .paisL = "" : .paisV = ""
            .p1s_A = "" : .p2s_A = "" : .p3s_A = "" : .p4s_A = "" : .p5s_A = "" : .eps_A = "" : .ps_A = "" : .fs_A = ""
            .p1s_B = "" : .p2s_B = "" : .p3s_B = "" : .p4s_B = "" : .p5s_B = "" : .eps_B = "" : .ps_B = "" : .fs_B = ""
            .home_penalty_score = "" : .away_penalty_score = "" : .Clf = "" : .series = "" : .stage = "" : .stage_id = ""
            .Grupo = "" : .Period = ""
        End With
    End Sub

    Public Sub ResetStrSDAPI()
        strCompeSDAPI = New STR_COMPE_SDAPI
        With strCompeSDAPI
            .idCompeSDAPI = "" : .idSeasonSDAPI = "" : .seasonSDAPI = "" : .compeSDAPI = "" : .compeOE = "" : .round = ""
            .TipoFase = "" : .nbDeporte = "" : .stage = "" : .Area = "" : .Grupo = "" : .FechaDesde = "" : .FechaHasta = ""
            .CodFase = -1
        End With
    End Sub

    Public Sub ResetArrayFasesStages()
        For q As Int16 = 0 To MAX_NUMBER_FASES
            arrFasesStages(q).idFaseGeca = -1
            arrFasesStages(q).stage = ""
            arrFasesStages(q).nbStage = ""
            arrFasesStages(q).Grupo = ""
            arrFasesStages(q).GrupoSDAPI = ""
            arrFasesStages(q).PuestoEnJuego = "0"
            arrFasesStages(q).WeekValida = 0
        Next
    End Sub

    ''' <summary>
    ''' Fases de la competicion en Geca_Gsm (idCompeGsm = 99999) sin stageSDAPI.
    ''' </summary>
    Public Function GetNumberOfFasesSinStageId(ByVal idCompe As Integer) As Integer
        Try
            Using cmd As New Odbc.OdbcCommand("SELECT COUNT(*) FROM Geca_Gsm WHERE idCompe = ? AND idCompeGsm = 99999 AND IFNULL(stageSDAPI,'') = ''", odbcMySQL)
                cmd.Parameters.AddWithValue("@idCompe", idCompe)
                Return CInt(cmd.ExecuteScalar())
            End Using
        Catch ex As Exception
            WriteLog("GetNumberOfFasesSinStageId, ERR: " & ex.ToString)
            Return 0
        End Try
    End Function

    Private Function AtributoXml(ByVal xmlNodo As XmlNode, ByVal sRuta As String) As String
        Dim xmlValor As XmlNode = xmlNodo.SelectSingleNode(sRuta)
        If xmlValor Is Nothing Then Return ""
        Return Trim(xmlValor.Value)
    End Function

    ''' <summary>
    ''' Fase (stage), serie y grupo del partido desde matchInfo.
    ''' </summary>
    Public Sub SDAPI_CogerFaseJornadaSegunDeporte(ByVal idDeporte As Short, ByVal matchInfo As XmlNode)
        strParSDAPI.stage = AtributoXml(matchInfo, "stage/@id")
        strParSDAPI.series = AtributoXml(matchInfo, "series/@name")
        If strParSDAPI.series = "" Then strParSDAPI.series = AtributoXml(matchInfo, "stage/@name")
        strParSDAPI.Grupo = AtributoXml(matchInfo, "series/@name")
    End Sub

    ''' <summary>
    ''' Casa la fase del partido con una de arrFasesStages, por su id o, si la fase no tiene id,
    ''' por su nombre. Devuelve False si no es una fase configurada.
    ''' </summary>
    Public Function SDAPI_ObtenerDatosCompeticionGecaUsandoSDAPI(ByVal idCompeSDAPI As String, ByVal stage As String) As Boolean
        For q As Int16 = 0 To MAX_NUMBER_FASES
            With arrFasesStages(q)
                If .idFaseGeca >= 0 AndAlso ((.stage <> "" AndAlso .stage = stage) OrElse (.stage = "" AndAlso .nbStage <> "" AndAlso .nbStage = strParSDAPI.series)) Then
                    strParSDAPI.CodFase = .idFaseGeca
                    If Trim(.Grupo) <> "" Then strParSDAPI.Grupo = Trim(.Grupo)
                    strParSDAPI.PuestoEnJuego = If(IsNumeric(.PuestoEnJuego), CInt(.PuestoEnJuego), 0)
                    strParSDAPI.WeekValida = .WeekValida
                    Return True
                End If
            End With
        Next
        Return False
    End Function

    ''' <summary>
    ''' Resultado final, por periodos, prorroga y penaltis desde liveData/matchDetails.
    ''' </summary>
    Public Sub SDAPI_CogerResultadoSegunDeporte(ByVal idDeporte As Short, ByVal matchDetails As XmlNode)
        With strParSDAPI
            .fs_A = AtributoXml(matchDetails, "scores/total/@home")
            .fs_B = AtributoXml(matchDetails, "scores/total/@away")
            .eps_A = AtributoXml(matchDetails, "scores/et/@home")
            .eps_B = AtributoXml(matchDetails, "scores/et/@away")
            .home_penalty_score = AtributoXml(matchDetails, "scores/pen/@home")
            .away_penalty_score = AtributoXml(matchDetails, "scores/pen/@away")
            Dim xmlPeriodos As XmlNodeList = matchDetails.SelectNodes("periods/period")
            Dim sPeriodosA(4) As String, sPeriodosB(4) As String
            For q As Integer = 0 To 4
                sPeriodosA(q) = If(q < xmlPeriodos.Count, AtributoXml(xmlPeriodos(q), "@home"), "")
                sPeriodosB(q) = If(q < xmlPeriodos.Count, AtributoXml(xmlPeriodos(q), "@away"), "")
            Next
            .p1s_A = sPeriodosA(0) : .p2s_A = sPeriodosA(1) : .p3s_A = sPeriodosA(2) : .p4s_A = sPeriodosA(3) : .p5s_A = sPeriodosA(4)
            .p1s_B = sPeriodosB(0) : .p2s_B = sPeriodosB(1) : .p3s_B = sPeriodosB(2) : .p4s_B = sPeriodosB(3) : .p5s_B = sPeriodosB(4)
        End With
    End Sub

    ''' <summary>
    ''' Estado en directo segun matchDetails@period: 1 primera parte, 2 descanso, 3 segunda,
    ''' 4 prorroga, 5 segunda parte de la prorroga, 6 penaltis.
    ''' </summary>
    Public Function SDAPI_GetEstadoSegunDeporte(ByVal idDeporte As Short, ByVal matchDetails As XmlNode) As Integer
        strParSDAPI.Period = AtributoXml(matchDetails, "@period")
        Select Case UCase(Replace(strParSDAPI.Period, " ", ""))
            Case "HALFTIME", "BREAK" : Return 2
            Case "SECONDHALF", "2" : Return 3
            Case "EXTRAFIRSTHALF", "EXTRATIME" : Return 4
            Case "EXTRASECONDHALF" : Return 5
            Case "PENALTYSHOOTOUT" : Return 6
            Case Else : Return 1
        End Select
    End Function

    Public Sub WriteLogUrls(ByVal Texto As String)
        Try
            FileOpen(11, RutaLocal(FicheroLogURl), OpenMode.Append)
            PrintLine(11, Trim(GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")) & ": " & Texto)
            FileClose(11)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fecha (yyyyMMdd) y hora (HHmm, en sHora) locales de strParSDAPI.dateUTC. Sin hora
    ''' ("yyyy-MM-ddT") la hora es "0000".
    ''' </summary>
    Public Function FechaLocalSDAPI(ByRef sHora As String) As String
        Dim sFecha As String = ""
        Dim sDateUTC As String = Trim(strParSDAPI.dateUTC)
        If sDateUTC.EndsWith("T") OrElse Len(sDateUTC) <= 11 Then
            sHora = "0000"
            Return Mid(sDateUTC, 1, 4) & Mid(sDateUTC, 6, 2) & Mid(sDateUTC, 9, 2)
        End If
        FechaEspanola(Date.ParseExact(Mid(sDateUTC, 1, 19), "yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture).ToString(), sFecha, sHora)
        Return sFecha
    End Function

    Public Function GetFechaUTC_MasDias(ByVal szFechaUTC As String, ByVal iDias As Short) As String
        Dim dateValue As Date = New Date(CInt(Mid(szFechaUTC, 1, 4)), CInt(Mid(szFechaUTC, 6, 2)), CInt(Mid(szFechaUTC, 9, 2)), 0, 0, 0)
        dateValue = dateValue.AddDays(iDias)
        Return String.Format("{0:0000}", dateValue.Year) + "-" + String.Format("{0:00}", dateValue.Month) + "-" + String.Format("{0:00}", dateValue.Day)
    End Function

    ''' <summary>
    ''' True cuando la competicion ya tiene partidos de fases de cuadro (CodFase > 0) en Calendario.
    ''' </summary>
    Public Function CheckSiCompeTieneCuadroMetido(ByVal conn As Odbc.OdbcConnection, ByVal idCompe As Integer) As Boolean
        Try
            Using cmd As New Odbc.OdbcCommand("SELECT COUNT(*) FROM Calendario WHERE idCompe = ? AND CodFase > 0", conn)
                cmd.Parameters.AddWithValue("@idCompe", idCompe)
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        Catch ex As Exception
            WriteLog("CheckSiCompeTieneCuadroMetido, ERR: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Siguiente idCal de la competicion: MAX(idCal) + 1, o 1 si no tiene partidos.
    ''' </summary>
    Public Function GetIdCal(ByVal idCompe As Integer) As Integer
        Using cmd As New Odbc.OdbcCommand("SELECT IFNULL(MAX(idCal),0) + 1 FROM Calendario WHERE idCompe = ?", odbcMySQL)
            cmd.Parameters.AddWithValue("@idCompe", idCompe)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Fecha y hora del partido en Estados Unidos (UTC - 5), "yyyy-MM-ddTHH:mm:ss"; sin hora, el
    ''' dia tal cual.
    ''' </summary>
    Public Function FechaNBA(ByVal dateUTC As String) As String
        Dim sDateUTC As String = Trim(dateUTC)
        If sDateUTC.EndsWith("T") OrElse Len(sDateUTC) <= 11 Then Return sDateUTC
        Return Date.ParseExact(Mid(sDateUTC, 1, 19), "yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture).AddHours(-5).ToString("yyyy-MM-ddTHH:mm:ss")
    End Function

    ''' <summary>
    ''' Jornada de un partido NBA con la nueva fecha de strParSDAPI.dateUTC: 1 mas los dias
    ''' distintos de FechaNBA anteriores en la competicion, como PonerJornadaNBA. Devuelve la
    ''' FechaNBA en FechaNBA, y la jornada de antes si falla.
    ''' </summary>
    Public Function Sacar_Jornada_NBA_USA(ByVal idCompe As Integer, ByVal Fecha As String, ByVal Hora As String, ByVal Jornada As Short, ByRef FechaNBA As String) As Short
        Try
            FechaNBA = Mdl_SDAPI_Funciones.FechaNBA(strParSDAPI.dateUTC)
            Using cmd As New Odbc.OdbcCommand("SELECT COUNT(DISTINCT LEFT(FechaNBA,10)) + 1 FROM Calendario WHERE idCompe = ? AND LEFT(FechaNBA,10) < ?", odbcMySQL)
                cmd.Parameters.AddWithValue("@idCompe", idCompe)
                cmd.Parameters.AddWithValue("@FechaNBA", Mid(FechaNBA, 1, 10))
                Return CShort(cmd.ExecuteScalar())
            End Using
        Catch ex As Exception
            WriteLog("Sacar_Jornada_NBA_USA, ERR: " & ex.ToString)
            Return Jornada
        End Try
    End Function

End Module

Class Constantes
    Public Enum enumTipoMsg
        ElvitraCore = NOTICIA_TIPO_CORREO_IMPORTER
    End Enum
End Class

Module Mdl_Gsm_Elvitra
    Public Enum enumTipo_Opcion_Web
        GSM = RESULTADOS_DESDE_OPTACORE
    End Enum
End Module
