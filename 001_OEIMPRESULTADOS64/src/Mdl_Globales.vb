''' <summary>
''' Holds the process-wide settings, codes and working records that the importer's modules share.
''' The directory constants are paths with no drive letter. Provider, result-source, database-type,
''' work-mode and update-type codes are plain numbers. Within each family the values differ, but
''' some values repeat across families. A Structure per feed (SDAPI, STATS, GSM, Elvitra) describes
''' a competition, phase, match or set of access settings. Most of these have one shared Public
''' instance, such as strF1, strCompeSDAPI, strParSDAPI, arrFasesStages or arrFasesStats. Every
''' field is module-level and the module holds no synchronization of its own. A value written by one
''' routine therefore stays visible to every other routine until it is overwritten.
''' </summary>
Module Mdl_Globales


    Public Version As String
    Public bX64 As Boolean
    Public bPlataformaDocker As Boolean
    Public Const PROGRAM_NAME As String = "Importador de Resultados "    ' Para el Log de Sucesos y el titulo de mensajes
    ''' <summary>
    ''' These paths begin with a backslash and carry no drive. Prefixing a drive string such as
    ''' DiscoLocal's default "c:" gives a rooted path on that drive.
    ''' </summary>
    Public Const DIR_CONFIG As String = "\Infofutbol\Config\"       'Directorio donde se encuentra el Xml 
    Public Const DIR_ONLINE As String = "\Infofutbol\OnLine\"       'Directorio donde se encuentra el Xml 
    Public Const DIR_FLASH As String = "\Infofutbol\Flash\"       'Directorio donde se encuentra el Xml 

    Public Const DIR_INFOFUTBOL As String = "\Infofutbol\BasesDatos\"
    ''' <summary>
    ''' Unlike the other directory constants, DIR_TMP has neither a leading nor a trailing
    ''' backslash, so joining it to a drive or a file name needs separators on both sides.
    ''' </summary>
    Public Const DIR_TMP As String = "INFOFUTBOL\TMP"

    Public Const FICHERO_CONFIG As String = "CFG_MYSQL_CONNECTION.Xml"          'Nombre del Xml de configuracion
    ''' <summary>
    ''' This path has no trailing backslash, unlike DIRECTORIO_PROCESADOS and
    ''' DIRECTORIO_FICHEROS_A_IMPORTAR, so appending a file name to it needs a separator.
    ''' </summary>
    Public Const DIRECTORIO_FICHEROS_A_ELVITRA_RECIBIDOS As String = "\Infofutbol\Elvitra\Recibidos" 'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_PROCESADOS As String = "\Infofutbol\Importar\Procesados\"
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR As String = "\Infofutbol\Importar\"
    ''' <summary>
    ''' The import subfolders below end without a backslash. Their parent
    ''' DIRECTORIO_FICHEROS_A_IMPORTAR ends with one, so a subfolder name can be appended to the
    ''' parent directly.
    ''' </summary>
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR_ELVITRA As String = "\Infofutbol\Importar\Elvitra" 'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR_ELVITRA_RECIBIDOS As String = "\Infofutbol\Importar\Elvitra\Recibidos" 'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR_SDAPI As String = "\Infofutbol\Importar\SDAPI" 'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR_STATS As String = "\Infofutbol\Importar\STATS" 'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR_GSM As String = "\Infofutbol\Importar\GSM"               'Directorio donde se encontraran los ficheros
    ''' <summary>
    ''' This is the only drive string given a value at declaration. Unidad_Servidor and
    ''' Unidad_Online stay Nothing until assigned.
    ''' </summary>
    Public DiscoLocal As String = "c:"
    Public Maquina As String
    Public Unidad_Servidor As String
    Public Unidad_Online As String
    Public DirectorioOnline As String
    Public TiempoBucle As Integer
    Public bEstoyTrabajando As Boolean
    Public FicheroLogURl As String
    ''' <summary>
    ''' Proveedor holds one of the PROVEEDOR_* codes 100 to 103. Those codes are a separate
    ''' numbering from RESULTADOS_DESDE_* (4 to 7), so values from the two families are not
    ''' comparable.
    ''' </summary>
    Public Proveedor As Short
    Public Const PROVEEDOR_STATS As Short = 100
    Public Const PROVEEDOR_SDAPI As Short = 101
    Public Const PROVEEDOR_ELVITRA As Short = 102
    Public Const PROVEEDOR_GSM As Short = 103
    Public Const ID_CONCEPTO_DEPORTE_STATS As Short = 50
    Public bdODBC As ODBCconnection
    Public bdODBC_A As ODBCconnection
    Public odbcMySQL As Odbc.OdbcConnection
    Public bConexionMySql As Boolean
    Public Const MODO_TRABAJO_EN_LOCAL As Short = 1
    Public Const MODO_TRABAJO_EN_SERVIDOR As Short = 2
    ''' <summary>
    ''' Holds MODO_TRABAJO_EN_LOCAL (1) or MODO_TRABAJO_EN_SERVIDOR (2). As a Short field it starts
    ''' at 0, which matches neither until it is assigned.
    ''' </summary>
    Public iModoTrabajo As Short
    Public Const BBDD_ACCESS_2003 As Integer = 1
    Public Const BBDD_ACCESS_97 As Integer = 2
    Public Const BBDD_SQLSERVER As Integer = 3
    Public Const BBDD_MYSQL As Integer = 4
    Public Const BBDD_ACCESS_2007 As Integer = 5
    ''' <summary>
    ''' The database codes do not follow release order (ACCESS_2007 is 5, after MYSQL at 4), so test
    ''' them for equality, not by range. iTipo_BBDD starts at 0, which matches no code.
    ''' </summary>
    Public iTipo_BBDD As Integer
    Public FicheroLog As String
    Public log As System.Diagnostics.EventLog
    Public Const NOTICIA_TIPO_CORREO As Integer = 50000                         ' para futbol
    Public Const NOTICIA_TIPO_CORREO_TENIS As Integer = 50001                   ' para tenis
    Public Const NOTICIA_TIPO_CORREO_IMPORTER As Integer = 50002
    Public usrModif As String
    Public usrAlta As String
    Public usrModifResult As String
    Public usrAltaResult As String
    ''' <summary>
    ''' The timer interval is in milliseconds (60000 ms is 60 s), while the next two values are in
    ''' minutes. If a counter advances once per tick, 5 ticks make the 5-minute status interval and
    ''' 2 ticks the 2-minute live-results interval.
    ''' </summary>
    Public Const TIEMPO_BUCLE_TIMER As Integer = 60000 ' cada 60 sg
    Public Const TIEMPO_ACTUALIZACION_ESTADO As Integer = 5 ' Cada 5 minurtos
    Public Const TIEMPO_ACTUALIZACION_RESULTADOS_DIRECTO As Integer = 2 ' Cada 2 minurtos
    Public ContadorTiempoCalendarioCorto As Integer
    Public CompeticionesCambiadas As String
    ''' <summary>
    ''' Like all Boolean module fields, these flags start as False until set.
    ''' </summary>
    Public bEnviadoLoDelDia As Boolean
    Public bEnviadoLoDeInicioDia As Boolean
    Public TiempoAnterior As String
    Public TiempoActual As String
    Public bPrimeraVez As Boolean
    Public ContadorTiempoResultados As Integer
    Public ContadorTiempoResultadosDirecto As Integer
    Public idCompeQuiniela As Integer
    Public bGenerarQuiniela As Boolean
    Public Const RESULTADOS_DESDE_ELVITRA As Short = 4
    Public Const RESULTADOS_DESDE_SDAPI As Short = 5
    Public Const RESULTADOS_DESDE_STATS As Short = 6
    Public Const RESULTADOS_DESDE_OPTACORE As Short = 7
    ''' <summary>
    ''' TIPO_RESULTADO_TODOS is 1 and TIPO_RESULTADO_DIRECTO is 2. They are a separate family from
    ''' the RESULTADOS_DESDE_* source codes above.
    ''' </summary>
    Public Const TIPO_RESULTADO_DIRECTO As Integer = 2
    Public Const TIPO_RESULTADO_TODOS As Integer = 1

    ''' <summary>
    ''' Pairs a Tipo code with an address string. strCorreosTo is declared without bounds, so it is
    ''' Nothing until a ReDim sizes it.
    ''' </summary>
    Structure STR_MAIL
        Dim Tipo As Short
        Dim Add As String
    End Structure
    Public cNombre As String = ""              ' Nombre
    Public cCuenta As String = ""              ' Cuenta
    Public SMTP1 As String = ""           ' Cuenta
    Public cUsuario As String = ""            ' usuario
    Public cPassword As String = ""             ' password
    Public strCorreosTo() As STR_MAIL

    Structure STR_OMO
        Dim OMO_User As String
        Dim OMO_Password As String
        Dim OMO_URL As String
        Dim OMO_COMPE As String
        Dim OMO_PARTIDO As String
        Dim OMO_IDIOMA As String
        Dim OMO_EQUIPO As String
        Dim OMO_TEAM_GAME As String
    End Structure
    Public strOMO As STR_OMO
    ''' <summary>
    ''' These are separate variables from the OMO_User and OMO_Password fields inside strOMO, which
    ''' stay Nothing until set.
    ''' </summary>
    Public OMO_USER As String = "usuario_omo"
    Public OMO_PASSWORD As String = "CONTRASENA_OMO"

    ' SDAPI
    Public Const SDAPI_TIPO_ACTUALIZACION_CALENDARIO_CORTO As Short = 3
    Public Const SDAPI_TIPO_ACTUALIZACION_CALENDARIO As Short = 1
    Public Const SDAPI_TIPO_ACTUALIZACION_RESULTADOS As Short = 2
    ''' <summary>
    ''' These templates contain the literal tokens SPORT, USUARIO and SDAPI_IDCOMPETICION in the
    ''' path and query, so they are not usable addresses until those tokens are replaced. STR_SDAPI
    ''' keeps separate URL strings.
    ''' </summary>
    Public Const URL_SDAPI_DEPORTE As String = "http://api.performfeeds.com/SPORT/tournamentcalendar/USUARIO?_rt=b"
    Public Const URL_SDAPI As String = "http://api.performfeeds.com/SPORT/match/USUARIO/?tmcl=SDAPI_IDCOMPETICION&_rt=b&_fmt=xml&live=yes"
    Public Const URL_SDAPI_CLF As String = "http://api.performfeeds.com/SPORT/standings/USUARIO/?tmcl=SDAPI_IDCOMPETICION&_rt=b&_fmt=xml"
    Public Const USER_SDAPI As String = "SDAPI_OUTLET_KEY"    ' deprecated
    Public Const USER_SDAPI_AS As String = "SDAPI_OUTLET_KEY_AS"    ' deprecated

    ''' <summary>
    ''' These strings start as Nothing. VB's &amp; operator treats Nothing as an empty string, so
    ''' concatenating onto them works, but calling a member such as Length before assignment throws.
    ''' </summary>
    Public SDAPI_CompeticionesCambiadas As String
    Public SDAPI_PartidosNoCasados As String
    Public SDAPI_CompeticionesPartidosAnadidos As String
    Public szMensaje As String

    Structure STR_SDAPI
        Dim SDAPI_User As String
        Dim SDAPI_Password As String
        Dim SDAPI_URL_DEPORTE As String
        Dim SDAPI_URL_FIX As String
        Dim SDAPI_URL_CLF As String
    End Structure
    Public strSDAPI As STR_SDAPI

    ''' <summary>
    ''' arrFasesStages(25) and arrFasesStats(25) take 25 as their upper bound, so each has 26 slots,
    ''' 0 to 25. A loop To MAX_NUMBER_FASES stays in range, but index 26 raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Const MAX_NUMBER_FASES As Integer = 25
    ''' <summary>
    ''' Describes one SDAPI competition and round. FechaDesde and FechaHasta are strings, so
    ''' comparing them as dates needs a parse or a fixed text format.
    ''' </summary>
    Structure STR_COMPE_SDAPI
        Dim idDeporte As Short
        Dim idCompeSDAPI As String
        Dim idSeasonSDAPI As String
        Dim seasonSDAPI As String
        Dim idCompe As Integer
        Dim compeSDAPI As String
        Dim compeOE As String
        Dim round_id As Integer
        Dim round As String
        Dim bPlayoff As Boolean
        Dim TipoFase As String
        Dim nVictorias As Short
        Dim CodFase As Short
        Dim idTipoCompe As Short
        Dim nbDeporte As String
        Dim stage As String
        Dim Area As String
        Dim Grupo As String
        Dim FechaDesde As String
        Dim FechaHasta As String
        Dim NumberOdStagesSinID As Integer
        Dim ResultadosDirecto As Integer
        Dim WeekValida As Integer
    End Structure
    ''' <summary>
    ''' This is declared before STR_PAR_SDAPI itself. VB resolves type names across the whole
    ''' module, so that order is legal.
    ''' </summary>
    Public strParSDAPI As Mdl_Globales.STR_PAR_SDAPI


    ''' <summary>
    ''' Shares idCompe and idCompeSDAPI with STR_COMPE_SDAPI, but keeps Jornada, codFase and
    ''' Temporada as Integer for standings work.
    ''' </summary>
    Structure STR_COMPE_SDAPI_CLF
        Dim idDeporte As Short
        Dim idCompeSDAPI As String
        Dim seasonSDAPI As String
        Dim idCompe As Integer
        Dim compeSDAPI As String
        Dim nbCompe As String
        Dim idTipoCompe As Integer
        Dim Jornada As Integer
        Dim codFase As Integer
        Dim Temporada As Integer
    End Structure
    Public strCompeSDAPI As STR_COMPE_SDAPI

    Public strSDAPIClf As Mdl_Globales.STR_COMPE_SDAPI_CLF

    ''' <summary>
    ''' Match record for the SDAPI feed. Its scores and period scores are String, unlike the Short
    ''' scores in STR_FUTBOL_F1, so callers convert them before any arithmetic or comparison.
    ''' </summary>
    Structure STR_PAR_SDAPI
        Dim game_id As String
        Dim away_team As String
        Dim home_team As String
        Dim away_team_id As String
        Dim away_score As String
        Dim home_team_id As String
        Dim home_score As String
        Dim idPartidoGs As Integer
        Dim idEstado As Integer
        Dim iEstadoPrevio As Short
        Dim CodFase As Short
        Dim Jornada As Short
        Dim Vis As String
        Dim Loc As String
        Dim idLoc As Integer
        Dim idVis As Integer
        Dim dateUTC As String
        Dim paisL As String
        Dim paisV As String
        Dim nbLoc As String
        Dim nbVis As String
        Dim status As String
        Dim p1s_A As String
        Dim p2s_A As String
        Dim p3s_A As String
        Dim p4s_A As String
        Dim p5s_A As String
        Dim eps_A As String
        Dim p1s_B As String
        Dim p2s_B As String
        Dim p3s_B As String
        Dim p4s_B As String
        Dim p5s_B As String
        Dim eps_B As String
        Dim ps_A As String
        Dim ps_B As String
        Dim fs_A As String
        Dim fs_B As String
        Dim away_penalty_score As String
        Dim Clf As String
        Dim home_penalty_score As String
        Dim week As Short
        Dim series As String
        Dim stage As String
        Dim stage_id As String
        Dim nGrupos As Short
        Dim Grupo As String
        Dim PuestoEnJuego As Integer
        Dim Period As String            ' SOLO PARA SDAPI

        Dim idEstadioLoc As Integer
        Dim idEstadioVis As Integer
        Dim WeekValida As Integer
    End Structure

    ''' <summary>
    ''' PuestoEnJuego is String here but Integer in STR_PAR_SDAPI, so copying between the two needs
    ''' a conversion.
    ''' </summary>
    Structure STR_FASE_STAGE
        Dim idFaseGeca As Short           'REVISAR SI ES ESTE EL C.FASE 0..N
        Dim stage As String
        Dim nbStage As String
        Dim Grupo As String
        Dim GrupoSDAPI As String
        Dim PuestoEnJuego As String
        Dim WeekValida As Integer
    End Structure
    ''' <summary>
    ''' Holds one slot per phase, indexed 0 to 25. It is shared, so entries from a previous
    ''' competition remain until overwritten.
    ''' </summary>
    Public arrFasesStages(25) As STR_FASE_STAGE



    ' ------------------
    '   STATS 
    ' ------------------
    Structure STR_COMPE_STATS
        Dim idDeporte As Short
        Dim idCompeSTATS As String
        Dim idSeasonSTATS As String
        Dim idCompe As Integer
        Dim idTipoCompe As Short
        Dim nbDeporte As String
        Dim CodFaseGeca As Short
        Dim CompeFases As String
        Dim nbParteStats As String
        Dim idParteStats As String
        Dim nbRoundStats As String
        Dim idRoundStats As String
        Dim compeSTATS As String
    End Structure

    Structure STR_FASE_SSTATS
        Dim idFaseGeca As Short
        Dim idParteStats As String
        Dim nbParteStats As String
        Dim idRoundStats As String
        Dim nbRoundStats As String
        Dim PuestoEnJuego As String
        Dim Grupo As String
    End Structure

    ''' <summary>
    ''' Groups the access settings (url, key, secret) for STATS requests. STR_GSM_ACCESS below keeps
    ''' separate URLs for competitions, matches and rounds.
    ''' </summary>
    Structure STR_STATS_ACCESS
        Dim url As String
        Dim key As String
        Dim secret As String
    End Structure

    Structure STR_GSM_ACCESS
        Dim urlCom As String
        Dim urlPar As String
        Dim urlRound As String
        Dim key As String
        Dim user As String
        Dim nbDeporte As String
    End Structure

    Public arrFasesStats(25) As STR_FASE_SSTATS
    Public strSTATS As STR_COMPE_STATS
    Public StatsAccess As STR_STATS_ACCESS
    Public GsmAccess As STR_GSM_ACCESS
    ''' <summary>
    ''' Elvitra update types are 10 for results and 1 for calendar.
    ''' </summary>
    Public Const ELVITRA_TIPO_ACTUALIZACION_RESULTADOS As Integer = 10
    Public Const ELVITRA_TIPO_ACTUALIZACION_CALENDARIO As Integer = 1


    ' ------------------
    '
    '   Elvitra
    '
    ' ------------------
    Public Const TIPO_CLASIFICACION_CARGA_DE_ELVITRA As Short = 10000
    ''' <summary>
    ''' Holds the same string as the F1 and F26 import constants, so all three file kinds are read
    ''' from one directory. It differs from DIRECTORIO_FICHEROS_A_ELVITRA_RECIBIDOS only in the
    ''' letter case of its last folder and a trailing backslash.
    ''' </summary>
    Public Const DIRECTORIO_FICHEROS_F1_F3_A_IMPORTAR As String = "\Infofutbol\Elvitra\recibidos\"               'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_PROCESADOS_F1 As String = "\Infofutbol\Elvitra\Procesados\F1\"
    Public Const DIRECTORIO_PROCESADOS_F3 As String = "\Infofutbol\Elvitra\Procesados\F3\"
    Public Const DIRECTORIO_FICHEROS_F1_A_IMPORTAR As String = "\Infofutbol\Elvitra\recibidos\"               'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_FICHEROS_F26_A_IMPORTAR  As String = "\Infofutbol\Elvitra\recibidos\"               'Directorio donde se encontraran los ficheros
    Public Const DIRECTORIO_PROCESADOS_F26 As String = "\Infofutbol\Elvitra\Procesados\F26\"

    ''' <summary>
    ''' Links one received F1/F3 file name to the Elvitra competition id and the local idCompe.
    ''' </summary>
    Structure STR_PARTIDO_F1_F3
        Dim FicheroF1_F3 As String
        Dim idCmpElviTra As Integer
        Dim idCompe As Integer
    End Structure
    Public strPartidoF1_F3 As STR_PARTIDO_F1_F3

    ''' <summary>
    ''' One match record for Elvitra data. strF1 is a single shared instance, so any field a routine
    ''' does not set still holds whatever was last written to it.
    ''' </summary>
    Structure STR_FUTBOL_F1
        Dim TipoFixture As Short     ' 1 = Para  F1 Elvitra, 2 = actualizar solo los resultados de F1 Elvitra
        Dim CodFase As Short
        Dim Jornada As Short
        Dim idCompeElvitra As Integer
        Dim idSeasonElvitra As Integer
        Dim idCompe As Integer
        Dim Competition As String
        Dim Competicion As String
        Dim Temporada As Integer
        Dim idTipoCompe As Short

        Dim game_id As Integer
        Dim detail_id As Short
        Dim szFecha As String
        Dim szHora As String
        Dim szFecaUtc As String
        Dim home_score As Short
        Dim away_score As Short
        Dim home_penalty_score As Short     ' penaltis
        Dim away_penalty_score As Short     ' penaltis
        Dim away_team_id As Integer
        Dim home_team_id As Integer
        Dim away_team As String
        Dim home_team As String
        Dim estado As Short
        Dim sdate As String
        Dim TBC As String
        Dim tz As String
        Dim round_number As Short
        Dim round_type As String
        Dim matchday As Short
        Dim idLoc As Integer
        Dim idVis As Integer
        Dim idPartidoGs As Integer
        Dim Clf As String
        Dim iEstadoPrevio As Short

        Dim Venue As String
        Dim idDeporte As Integer
        Dim nbLoc As String
        Dim nbVis As String
        Dim idEstadioLoc As String
        Dim idEstadioVis As String
        Dim paisLoc As String
        Dim paisVis As String
        Dim opcQuiniela As String
        Dim szFecaUtcOld As String
        Dim usrModifResul As String

        Dim game_period As String
        Dim match_status As String
    End Structure
    Public strF1 As STR_FUTBOL_F1

    ''' <summary>
    ''' Has the same value, 10000, as TIPO_CLASIFICACION_CARGA_DE_ELVITRA, so a stored 10000 matches
    ''' a test against either constant.
    ''' </summary>
    Public Const CLF_LOADED_FROM_SDAPI As Integer = 10000
End Module
