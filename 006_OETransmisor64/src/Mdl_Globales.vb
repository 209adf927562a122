Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports System.Threading



''' <summary>
''' Process-wide settings, constants and record layouts. Fields not initialised here start as
''' Nothing, zero or False.
''' </summary>
Module Mdl_Globales

    Public Version As String

    Public bX64 As Boolean

    Public bPlataformaDocker As Boolean  ' cuando el script de arranque ponga -docker el programa toma muchas cosas de su ini como por ejemplo config de mysql. 

    Public bModoRestringido As Boolean  '  Para ejecutar el Transmisor con privilegios restringidos. A partir de este punto acccederemos a rutas de contenedores. Se lanzará el Transmisor con la opción -restrinegido


    ''' <summary>
    ''' These paths carry no drive and start with a backslash, so a prefix such as "c:" goes in
    ''' front of them.
    ''' </summary>
    Public Const DIR_CONFIG As String = "\Drasara\Config\"
    Public Const DIR_ONLINE As String = "\Drasara\OnLine\"
    Public Const DIR_FLASH As String = "\Drasara\Flash\"
    ''' <summary>
    ''' Has no As clause, so it takes String from its literal. Unlike the others it has no leading
    ''' or trailing backslash.
    ''' </summary>
    Public Const DIR_TMP = "DRASARA\TMP"

    ''' <summary>
    ''' Has no trailing backslash; the leading one comes from the path constants, e.g. "c:" &amp;
    ''' DEFAULT_DIRECTORIO_TRANSMITIR gives "c:\Drasara\Transmitir".
    ''' </summary>
    Public Const DEFAULT_MAQUINA_DONDE_COGER_ARCHIVOS = "c:"

    Public Const DEFAULT_DIRECTORIO_ONLINE_ELVITRA As String = "\Drasara\Elvitra\Online\"
    Public Const DEFAULT_DIRECTORIO_ONLINE_GS As String = "\Drasara\Online\"
    Public Const DEFAULT_DIRECTORIO_ONLINE_DESCRIPTORES As String = "\Drasara\Transmitir\Desc\"
    Public Const DEFAULT_DIRECTORIO_FICHEROS_A_TRANSMITIR As String = "\Drasara\Transmitir\"
    Public Const DIRECTORIO_LOG As String = "\Drasara\log\"

    Public Const DEFAULT_DIRECTORIO_TRANSMITIR As String = "\Drasara\Transmitir"
    Public Const DEFAULT_DIRECTORIO_THREAD_TRS As String = "\Drasara\Transmitir\THR"

    Public Const DIRECTORIO_SFTP_KEYS As String = "\drasara\keys\"


    Public DirectorioOnLineElvitra As String
    Public DirectorioOnLineGs As String
    Public DirectorioOnLineDescriptores As String

    Public DirectorioTransmitir As String

    Public MaquinaDondeCogerArchivos As String


    Public Const DIAS_DE_PERMANENCIA_DE_LOGS_Y_ARCHIVOS As Int16 = 8

    Public Const FICHERO_CONFIG As String = "CFG_MYSQL_CONNECTION.Xml"

    Public sFechaHoy As String

    Public Maquina As String


    Public Unidad_Servidor As String
    Public Unidad_Online As String

    Public DirectorioOnline As String

    'Configuracion del Timer
    Public TiempoBucle As Integer   ' En milisegundos

    ' Identificador para el control de Copia de Trs
    Public idMaquina As Integer

    'Directorio donde va la copia del Trs
    Public DiscoBase As String
    Public DiscoConfiguracion As String


    'Directorio Donde se almacenan los LOG
    Public DirectorioLog As String
    Public FicheroLog As String

    Public Const NOMBRE_FICHEROLOG As String = "OeTransmisor.log"

    Public bPararTransmisiones As Boolean

    Public Const MODO_DESATENDIDO As Int16 = 1
    Public Const MODO_ATENDIDO As Int16 = 0

    Public Const TRACE_BASIC As Int16 = 0
    Public Const TRACE_EXTENDED As Int16 = 1

    Public TraceLevel As Int16
    Public iModoEjecucion As Int16

    Public Nid_Usuario As Integer
    Public Nivel_Usuario As Integer

    Public Const DEFAULT_NUM_MAX_REINTENTOS As Int16 = 10
    Public NumMaxReintentos As Int16

    Public ListaClientesSeleccionados As String


    Public param_Correo As p_correo

    Public Const SERVIDOR_CORREO_GMAIL As Int16 = 4

    Public ListaDireccionesCorreo As String

    Public Const NOTICIA_TIPO_CORREO = 50000

    Public Const PROGRAM_NAME As String = "Oe_Transmisor_64"

    ''' <summary>
    ''' VB names are not case sensitive, so ODBCconnection and OdbcConnection are the same type.
    ''' </summary>
    Public bdODBC As ODBCconnection
    Public bdODBCTH As ODBCconnection


    Public bdODBC_A As ODBCconnection

    Public odbcMySql, odbcMySqlTH As OdbcConnection

    Public bConexionMySql As Boolean
    Public bConexionMySqlTH As Boolean

    Public iModoTrabajo As Int16
    Public Const MODO_TRABAJO_EN_LOCAL As Int16 = 1
    Public Const MODO_TRABAJO_EN_SERVIDOR As Int16 = 2
    Public iTipo_BBDD As Integer
    Public Const BBDD_ACCESS_2003 As Integer = 1
    Public Const BBDD_ACCESS_97 As Integer = 2
    Public Const BBDD_SQLSERVER As Integer = 3
    Public Const BBDD_MYSQL As Integer = 4
    Public Const BBDD_ACCESS_2007 As Integer = 5


    ''' <summary>
    ''' Interval counts in ticks scale by this value. Raising it to 6000 would make 120 ticks last
    ''' 12 minutes instead of 6.
    ''' </summary>
    Public Const TIEMPO_BUCLE_TIMER As Integer = 3000  'Cada vuelta de timer son 3 seg

    Public ContadorBusquedas As Integer

    Public ContadorBusquedasEnvioRemotos As Integer

    Public ContadorCambioDia As Integer

    Public IntervaloBusquedaEnviosRemotos As Integer

    Public Const INTERVALO_BUSQUEDAS As Int16 = 2

    ''' <summary>
    ''' Evaluated at compile time to 600, which must stay within Int16 (at most 32767).
    ''' </summary>
    Public Const INTERVALO_COMPROBAR_SI_CAMBIO_DIA As Int16 = 10 * 60 ' cada 10 minutos

    Public INTERVALO_LENTO_BUSQUEDA_TRANSMISIONES_REMOTAS As Int16

    Public Const BUSQUEDA_TRANSMISIONES_REMOTAS As Integer = 120  'numero de vueltas que se hace para buscar transmisiones remotas  120 * 3 = 360 segundos = 6minutos

    Public Const TIEMPO_ANTIGUEDAD_ARCHIVOS_TRANSMITIR As Integer = 15    ' Minutos de antiguedad en los trs

    Public Const TIEMPO_ESPERA_ANTES_REINTENTO As Integer = 60  'Segundos que tarda en volver a aparecer los servicios para transmitir (siempre que supere la antiguedad)

    Public Const TIEMPO_ENTRE_CORREOS_DE_ERROR As Integer = 1800  ' unos 30 minutos  (en segundos)

    Public Const NUMERO_INICIAL_CLIENTES As Int16 = 150

    Public Const NUMERO_INICIAL_SERVICIOS As Int16 = 150


    Public NumeroServiciosActivos As Integer
    Public NumeroClientesActivos As Integer
    Public NumeroClientesConArchivosPendientes As Integer

    Public NumeroMaximoClientes As Integer
    Public NumeroMaximoServicios As Integer

    Public bSoloClientesConPendientes As Boolean

    Public Const INCREMENTO_EN_ARRAYS As Int16 = 10

    ''' <summary>
    ''' STR_SERVICIO is a Structure, so this holds a copy. Changing it does not change the
    ''' arrServicios element it came from.
    ''' </summary>
    Public strArchivoEncontrado As STR_SERVICIO   '  Variable donde pondremos el servicio del ultimo archivo encontrado. Lo usaremos para el cambio de estado.

    Public arrServicios() As STR_SERVICIO                  ' Array donde guarestado_de_separadorremos todos los servicios por los que estamos dando Folders
    Public arrTransmisiones(,) As STR__CLIENTES_SERVICIOS  ' Array donde guardaremos para cada servicio (en fila) y cada cliente (en columna)
    '  El estado de las transmisiones del ultimo trs enviado
    Public arrClientes() As STR_CLIENTE


    ''' <summary>
    ''' The four service states are 0 to 3. A new state needs a value not already in use.
    ''' </summary>
    Public Const SERVICIO_TRANSMITIDO As Int16 = 0
    Public Const SERVICIO_PENDIENTE_TRANSMITIR As Int16 = 1
    Public Const SERVICIO_RETRASADO_POR_ERROR As Int16 = 2
    Public Const SERVICIO_FINALIZADO_POR_REINTENTOS As Int16 = 3


    ''' <summary>
    ''' Not a Const, unlike ESTADO_TRS_TRANSMITIENOD, so it is a writable field that starts at 1.
    ''' </summary>
    Public ESTADO_TRS_LIBRE As Int16 = 1
    Public Const ESTADO_TRS_TRANSMITIENOD As Int16 = 2

    Public Const TIPO_TRACE_ERROR As Int16 = 0
    Public Const TIPO_TRACE_INFO As Int16 = 1


    ''' <summary>
    ''' Delivery types run from 1 to 7. The comment on idTipoProtocolo lists only the first two.
    ''' </summary>
    Public Const TIPO_ENVIO_FTP As Int16 = 1
    Public Const TIPO_ENVIO_HTTP As Int16 = 2
    Public Const TIPO_ENVIO_EMAIL As Int16 = 3
    Public Const TIPO_ENVIO_SFTP As Int16 = 4
    Public Const TIPO_ENVIO_HTTP_EVTETIA As Int16 = 5
    Public Const TIPO_ENVIO_HTTP_PRISA As Int16 = 6
    Public Const TIPO_ENVIO_HTTP_COMO_EVTETIA As Int16 = 7

    ' Tipos de envio de Clientes.idTipoEnvio, para el hilo de cada cliente y Envios_Envios (tambien
    ' como TipoTransmision, alias en el proyecto).
    Public Enum TipoProto
        FTP_PUSH = TIPO_ENVIO_FTP
        HTTP_COPA_SIMPLE = TIPO_ENVIO_HTTP
        SFTP = TIPO_ENVIO_SFTP
        HTTP_EVTETIA_XML = TIPO_ENVIO_HTTP_EVTETIA
        HTTP_PRISA_XML = TIPO_ENVIO_HTTP_PRISA
        HTTP_EVTETIA_FILE = TIPO_ENVIO_HTTP_COMO_EVTETIA
    End Enum
    Public Const TipoTransmision_Drasara_Ftp As Int16 = TIPO_ENVIO_FTP
    Public Const TipoTransmision_Drasara_Http As Int16 = TIPO_ENVIO_HTTP

    ' Estado de cada servicio (idEstadoTrs).
    Public Enum EstadoTrs
        TERMINADO = SERVICIO_TRANSMITIDO
        PEND_DE_TRANSMITIR = SERVICIO_PENDIENTE_TRANSMITIR
        [ERROR] = SERVICIO_RETRASADO_POR_ERROR
        TERMINADO_ERROR = SERVICIO_FINALIZADO_POR_REINTENTOS
    End Enum

    ' Estado de cada cliente.
    Public Enum Estado
        BUSY = ESTADO_TRS_TRANSMITIENOD
    End Enum

    ' Resultado de un envio (Envios_Envios.Resultado): EXITO es 0.
    Public Enum Resultados
        EXITO = 0
        MAL_FICHERO = 1
        MAL_MENSAJE_200_EN_CUERPO = 2
    End Enum

    Public Const NumeroMaximoThreadsParaTransmitir As Integer = NUMERO_INICIAL_SERVICIOS


    ''' <summary>
    ''' Multipart separator used by EnviarAPrisa. The request's Content-Type header must name the
    ''' same string, and the file content must not contain it.
    ''' </summary>
    Public Const boundary As String = "AaB03x"
    Public Const boundary2 As String = "BbC04y"

    Public Const ID_FICHEROS_KEY_EN_NOTICIAS As Integer = 101

    Structure DATOS_FTP
        Dim FtpAdd As String
        Dim User As String
        Dim Pwd As String
        Dim Directorio As String
        Dim Port As String
        Dim FtpPassive As Int16
        Dim TLS As Int16                'tiene valores 0=FtpSECURE.None y 1=FtpSECURE.Explicit , por lo que hacemos que coincida
        Dim iKey As Integer ' para identificar el registro en noticias de la informacion que necesita un keyfile
    End Structure

    Structure DATOS_HTTP
        Dim Url As String
        Dim User As String
        Dim Pwd As String

    End Structure

    Structure STR_ARCHIVO_ENCONTRADO
        Dim Archivo As String
        Dim nbServicio As String
        Dim SiglasServicio As String

        Dim idCompe As Integer   ' identificador de la competicion
        Dim idLoc As Integer
        Dim idVis As Integer
        Dim idTabla As Integer
    End Structure

    ''' <summary>
    ''' Structure, so assigning an element of arrClientes copies it. Changes must be written back to
    ''' the array element.
    ''' </summary>
    Structure STR_CLIENTE
        Dim idCliente As Integer
        Dim Cliente As String
        Dim Estado As Int16
        Dim DirectorioTransmision As String
        Dim idTipoProtocolo As Int16     'Tipo de envio 1=FTP, 2=HTTP
        Dim NivelTrace As Int16       'Niveles de Trace posibles 1=Solo errores, 2=Errores,cambios de estado ,   9=Detallado 
        Dim bEmailError As Boolean    ' Para indicar si queremos que nos mande un correo de error
        Dim EmailErrorAdd As String
        Dim Thread As ClassThread
        Dim FtpData As DATOS_FTP
        Dim HttpData As DATOS_HTTP
    End Structure

    ''' <summary>
    ''' Fields read by Mdl_Http_Raros: idCompe is sent as v_year_comp_id and ID_COMP_TEMP,
    ''' idCompeUnico as competitionId and ID_COMP, idTemp as the season and idDep as the sport.
    ''' </summary>
    Structure STR_SERVICIO
        Dim Archivo As String
        Dim ArchivoCopia As String     'Nombre de archivo a copiar a Elvitra 
        Dim nbServicio As String
        Dim SiglasServicio As String
        Dim SiglasServicioEnHeader As String
        Dim idCompe As Integer
        Dim idLoc As Integer
        Dim idVis As Integer
        Dim idTabla As Integer
        Dim idCompeUnico As Integer
        Dim idTemp As Integer
        Dim idDep As Int16
        ''' <summary>
        ''' EnviarAPrisa uses FG as the upload file name when SiglasServicio is "CGF", and FN for
        ''' all other services.
        ''' </summary>
        Dim FG As String
        Dim FN As String

        ' Datos de directorio para elvitra
        Dim ClaveArchivo As String  'Pasada a https

        ' Datos para ElvitraEvtetia
        Dim ValdeGameId As String
        Dim ValdeMatchDay As String

    End Structure

    Structure STR__CLIENTES_SERVICIOS
        Dim idServicio As Integer
        Dim idProducto As Integer
        Dim bActualizado As Boolean
        Dim idEstadoTrs As Int16
        Dim nReintentos As Int16
        Dim SegundosDesdeUltimoIntento As Integer
    End Structure


    Structure p_correo
        Dim sHost As String      ' Servidor de correo saliente. Aqui podríamos guardar también el puerto (separado por :)
        Dim sCuenta As String     ' Cuenta de quién manda el correo
        Dim sUsuario As String         ' Usuario que va a iniciar sesión. Podría ser distinto de la cuenta 
        Dim sPassword As String
    End Structure

End Module
