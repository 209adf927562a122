' Shared process-wide state for the tennis XML generator: directory and file-name constants,
' work-mode and database-type codes, action labels, result codes and timer intervals, plus mutable
' globals that Main fills at startup and the timer tick reads on every pass. Structures group one
' match, one competition, set scores, players, mail recipients and log-upload FTP settings, with
' single shared instances or fixed arrays holding the current values. Leer_Nombre_Maquina returns
' the machine name and turns any exception into an empty string.
Imports OE_Dll_Clasificaciones


Module Mdl_Globales

    ''' <summary>
    ''' Main assigns a fixed version text here before anything else runs.
    ''' </summary>
    Public Version As String
    ''' <summary>
    ''' Set by Main from Environment.Is64BitProcess and passed to AbrirBBDD on every tick.
    ''' </summary>
    Public bX64 As Boolean
    ''' <summary>
    ''' When Main finds this True it calls PruebasRelacionadasConDocker once, before the timer
    ''' starts.
    ''' </summary>
    Public bPlataformaDocker As Boolean

    ''' <summary>
    ''' Main sets this True. The first tick whose AbrirBBDD succeeds clears it and runs
    ''' BorrarRegistroParado and GrabarVersionProgrma, so those run once per process. Ticks that
    ''' fail to open the database leave it True.
    ''' </summary>
    Public bPrimeraVez As Boolean

    ''' <summary>
    ''' These paths start and end with a backslash and carry no drive, so they are joined to a drive
    ''' prefix such as "c:". Main passes DIR_FLASH with "c:" to CrearDirectoriosNecesarios.
    ''' </summary>
    Public Const DIR_CONFIG As String = "\Infofutbol\Config\"
    Public Const DIR_ONLINE As String = "\Infofutbol\OnLine\"
    Public Const DIR_FLASH As String = "\Infofutbol\Flash\"
    Public Const DIR_INFOFUTBOL As String = "\Infofutbol\BasesDatos\"

    ''' <summary>
    ''' Unlike the paths above, this one has neither a leading nor a trailing backslash.
    ''' </summary>
    Public Const DIR_TMP As String = "INFOFUTBOL\TMP"
    Public Const FICHERO_CONFIG As String = "CFG_MYSQL_CONNECTION.Xml"

    Public DiscoLocal As String = "c:"

    Public Maquina As String

    ''' <summary>
    ''' Main first sets Unidad_Online to the current millisecond Mod 100 as text, so a clock at 437
    ''' ms gives "37". It replaces that with "c:" whenever DirectorioOnline is not "REMOTO",
    ''' compared case-insensitively.
    ''' </summary>
    Public Unidad_Servidor As String
    Public Unidad_Online As String
    Public DirectorioOnline As String

    ''' <summary>
    ''' Tick interval in milliseconds. It defaults to TIEMPO_BUCLE_TIMER, and a TIEMPO_BUCLE=30
    ''' argument makes it 30000.
    ''' </summary>
    Public TiempoBucle As Integer
    Public bdODBC As ODBCconnection
    Public bdODBC_A As ODBCconnection
    ''' <summary>
    ''' The connection handed to every tennis routine during a tick. The tick skips that work when
    ''' it is Nothing after AbrirBBDD.
    ''' </summary>
    Public odbcMySQL As System.Data.Odbc.OdbcConnection

    ''' <summary>
    ''' Main sets server mode, then overwrites it with the XML setting, and a MODOTRABAJO
    ''' command-line argument overrides both.
    ''' </summary>
    Public iModoTrabajo As Short
    Public Const MODO_TRABAJO_EN_LOCAL As Short = 1
    Public Const MODO_TRABAJO_EN_SERVIDOR As Short = 2

    ''' <summary>
    ''' Access 2007 is code 5 and is not adjacent to the other Access codes, so compare against the
    ''' constants rather than testing a numeric range.
    ''' </summary>
    Public iTipo_BBDD As Integer
    Public Const BBDD_ACCESS_2003 As Integer = 1
    Public Const BBDD_ACCESS_97 As Integer = 2
    Public Const BBDD_SQLSERVER As Integer = 3
    Public Const BBDD_MYSQL As Integer = 4
    Public Const BBDD_ACCESS_2007 As Integer = 5

    Public FicheroLog As String
    Public FicheroLogTenis As String
    Public log As System.Diagnostics.EventLog

    Public Const NOTICIA_TIPO_CORREO As Integer = 50000
    Public Const NOTICIA_TIPO_CORREO_TENIS As Integer = 50001

    ''' <summary>
    ''' modo_trabajo is a String, so its codes "1" and "2" are compared as text, not as numbers.
    ''' </summary>
    Public Structure Server_Process_Param
        '--------------------------------------------------
        'Parametros del programa lanzador
        '--------------------------------------------------
        Public dir_config As String
        Public dir_pgm_origen As String
        Public url_descarga As String
        Public modo_trabajo As String '1 - descarga del ftp
        '2-Se la suble el usuario
        Public dir_pgm_destino As String
        Public e_mail As String
        '--------------------------------------------------
    End Structure

    Public strParam As Server_Process_Param


    '------------------------------------------------------------------
    '   Tiempo de chequeo de si hay partidos sin resultados
    '------------------------------------------------------------------
    Public Const TIEMPO_BUCLE_TIMER As Integer = 120000 'en milisegundos

    Public Structure STR_OMO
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
    ''' Each match carries ids from two numbering schemes, the Elvitra fields and the Gs fields,
    ''' with suffixes 1 and 2 for the two sides. One shared instance, strPartido, holds the current
    ''' match.
    ''' </summary>
    Public Structure STR_PARTIDO
        '-------------------------------------------------
        'Datos generales de los partidos Elvitra = Abelson
        '-------------------------------------------------
        Dim idPartidoElvitra As Integer
        Dim idPartidoGS As Integer
        Dim StartTime As String
        Dim Estado As Short
        '-------------------------------------------------
        'Cruces
        '-------------------------------------------------
        Dim idEq1Elvitra As Integer
        Dim idEq2Elvitra As Integer
        Dim NbJug1 As String
        Dim NbJug2 As String
        Dim iCat As Short
        Dim iDrawPosition1 As Short
        Dim iDrawPosition2 As Short
        Dim iRound As Short

        Dim idEq1Gs As Integer
        Dim idEq2Gs As Integer
        Dim PaisJ1 As String
        Dim PaisJ2 As String
        Dim IdEntryJ1 As Integer
        Dim IdEntryJ2 As Integer

        '-------------------------------------------------
        'Resultados
        '-------------------------------------------------
        Dim idWin As Integer
        Dim TipoResul As String
        Dim idSirviendo As String
        Dim NSets As Short
        Dim codFase As Short
        '-------------------------------------------------
        'Cosas que te hacen falta para el canto a calendario
        '-------------------------------------------------
        Dim Jornada As Short
    End Structure

    Public strPartido As STR_PARTIDO

    ''' <summary>
    ''' Competition counterpart of STR_PARTIDO, holding Elvitra and Geca ids side by side, with one
    ''' shared instance in strCompe.
    ''' </summary>
    Public Structure STR_COMPETICION
        Dim idCmpElvitra As Integer
        Dim Competicion As String
        Dim nbCompeElvitra As String
        Dim idCmpGeca As Integer
        Dim iCat As Short
        Dim idDep As Short
        Dim nRondasStats As Short
        Dim nRondasGeca As Short
    End Structure

    Public strCompe As STR_COMPETICION

    ''' <summary>
    ''' Local is 0 and visitor is 2, so the two indices are not consecutive and 1 belongs to
    ''' neither.
    ''' </summary>
    Public Const INDICE_VISITANTE As Short = 2
    Public Const INDICE_LOCAL As Short = 0

    ''' <summary>
    ''' Fixed text labels for logged actions, so comparisons on them are exact and case-sensitive.
    ''' </summary>
    Public Const ACCION_ACTUALIZAR_RESULTADO As String = "Act. resultado"
    Public Const ACCION_PARTIDO_CASADO As String = "Partido casado"
    Public Const ACCION_JUGADOR_CASADO As String = "Jugador casado"
    Public Const ACCION_JUGADOR_ALTA As String = "Jugador alta"
    Public Const ACCION_EQUIPO_CASADO As String = "Equipo casado"
    Public Const ACCION_ARCHIVO_INICIO_PROCESO As String = "Inicio proceso archivo"
    Public Const ACCION_ARCHIVO_FIN_PROCESO As String = "Fin proceso archivo"
    Public Const ACCION_ERROR_PROCESANDO As String = "Error procesando archivo"
    Public Const ACCION_LOG_PASO As String = "Log de accion"
    Public Const ACCION_ARCHIVO_NO_PROCESADO As String = "No procesado"

    ''' <summary>
    ''' RESULTADO_BYE and RESULTADO_WIN are both 0, so comparing against 0 cannot tell a bye from a
    ''' win.
    ''' </summary>
    Public Const RESULTADO_RETIRED As Short = 1
    Public Const RESULTADO_WALKOVER As Short = 2
    Public Const RESULTADO_DEFAULTED As Short = 3
    Public Const RESULTADO_BYE As Short = 0
    Public Const RESULTADO_WIN As Short = 0

    '-------------------------------------------------
    '   Directorios de tenis
    '-------------------------------------------------
    Public Const DIRECTORIO_PROCESADOS As String = "\Infofutbol\Tenis\Procesados\"
    Public Const DIRECTORIO_FICHEROS_A_IMPORTAR As String = "\Infofutbol\Tenis\"

    '-------------------------------------------------
    '   Del timer
    '-------------------------------------------------
    Public ContadorResultados As Integer
    Public ContadorTiempo As Integer

    '-------------------------------------------------------------
    '   Del programa de tenis que no tiene interface
    '-------------------------------------------------------------
    Public PathArchivos As String
    Public bGenerarCR3 As Boolean
    Public sGenerarCalendario As String
    Public sGenerarCalendarioDirecto As String
    Public FechaHora As String
    Public usrTenis As String

    Public Const TENIS_IMPORTER As String = "OE_IMP_TENIS"

    Public MensajeError As String

    Public NProcesados As Integer

    ''' <summary>
    ''' Makes the hour-0 job run once per day. A tick during hour 23 sets it False, and the first
    ''' qualifying tick in hour 0 runs the job and sets it True.
    ''' </summary>
    Public bEnviadoLoDeInicioDia As Boolean

    Public TenisTipoFeed As Integer
    Public Const TENIS_TIPO_FEED_ABELSON As Integer = 1
    Public Const TENIS_TIPO_FEED_STATS As Integer = 2
    Public Const TENIS_TIPO_FEED_DESCONOCIDO As Integer = 0

    ''' <summary>
    ''' These three are whole numbers; the inline comment gives seconds as the unit only for the
    ''' short-calendar interval, 5 + 7 = 12.
    ''' </summary>
    Public Const TIEMPO_ACTUALIZACION_ESTADO As Integer = 300
    Public Const TIEMPO_ACTUALIZACION_RESULTADOS_DIRECTO As Integer = 150
    Public Const TIEMPO_ACTUALIZACION_CALENDARIO_CORTO As Integer = 5 + 7 'segundos
    Public ContadorTiempoCalendarioCorto As Integer
    ''' <summary>
    ''' Declared without bounds, so the array is Nothing until it is sized.
    ''' </summary>
    Public strCorreosTenisTo() As STR_MAIL

    Public Structure STR_MAIL
        Dim Tipo As Short
        Dim Add As String
    End Structure

    Public strFtpLog As FTP_LOG

    Public Structure FTP_LOG
        Dim ftpAdd As String
        Dim ftpUser As String
        Dim ftpPassword As String
        Dim ftpDirectorioLog As String

    End Structure


    ''' <summary>
    ''' Any exception returns "" instead of propagating, so callers must treat an empty result as an
    ''' unknown name.
    ''' </summary>
    Public Function Leer_Nombre_Maquina() As String

        Try
            Return My.Computer.Name

        Catch ex As Exception
            Return ""
        End Try

    End Function


    Public OMO_USER As String = "<OMO_USER>"
    Public OMO_PASSWORD As String = "<OMO_PASSWORD>"

    Public Structure STR_SET
        Public sEntryWin As String
        Public M1 As String
        Public TB1 As String
        Public M2 As String
        Public TB2 As String
        Public Estado As Short
    End Structure

    Public Structure STR_JUGADOR
        Public NbCElvitra As String
        Public NbElviTra As String
        Public ApllElvitra As String

        Public NidElvitra As Integer
        Public NidGs As Integer
        Public NbGs As String

        Public Pais As String

    End Structure

    ''' <summary>
    ''' VB bounds are upper indices, so strSets has six elements (0 to 5) and strJugador has five (0
    ''' to 4).
    ''' </summary>
    Public strSets(5) As STR_SET
    Public strJugador(4) As STR_JUGADOR

    Public SMTP1 As String = "smtp.servidor.example"


    Public cNombre As String = "Servicio de Noticias (Ejemplo)"
    Public cCuenta As String = "envios@servidor.example"

    Public cUsuario As String = "<SMTP_USER>"
    Public cPassword As String = "<SMTP_PASSWORD>"

End Module
