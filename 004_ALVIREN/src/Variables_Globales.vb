Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Data.Odbc

''' <summary>
''' Module members are Shared for the whole process. Every caller reads and writes the same Datos_*
''' records, arrays, sql text and streamWriter, so two generations running at once on different
''' threads would overwrite each other's state.
''' </summary>
Module Variables_Globales

  '****************************
  '** Types de la DLL actual **
  '****************************
  Public Structure tDll

    Dim TipoXml As String
    Dim Unidad_Servidor As String            ' Unidad donde se almacena el fichero XML
    Dim Unidad_Almacen As String             ' Unidad no OnLine
    Dim Unidad_OnLine As String              ' Unidad OnLine
    Dim Directorio_Almacen As String         ' Directorio no OnLine
    Dim Directorio_OnLine As String          ' Directorio OnLine
    ''' <summary>
    ''' tDll is a structure, so copying it copies its fields, but this array field is copied only as
    ''' a reference. Both copies then share the same parameter array.
    ''' </summary>
    Dim array_PARAM() As String              ' Array con los parámetros de entrada

  End Structure

  '************************************
  '** Types generales de los ejemplos	**
  '************************************
  Public Structure tParam

    Dim iCom As Integer                       ' Código de la Competición
    Dim sFecIni As String                     ' Fecha Inicio
    Dim sFecFin As String                     ' Fecha Fin
    Dim idCal As Integer                      ' Código del Calendario
    Dim idFas As Short                        ' Código de la Fase
    Dim idJor As Short                        ' Código de la Jornada
    Dim sFecCrr As String                     ' Fecha de Proceso
    Dim iCli As Integer                       ' Código del Cliente
    Dim iDTO As Short                         ' Código del DTO
    Dim iITEM As Short                        ' Código del ITEM
    Dim iURL As Short                         ' Flag para informar la URL
    Dim iTabla As Integer                     ' Código de la Clasificación
    Dim iEqu As Integer                       ' Código del Equipo
    Dim sSiglas As String                     ' Siglas de la Competición
    Dim bDuracion As Boolean                  ' Se indica si hay que calcular la Duración
    Dim idLista As Integer                    ' se indica si tiene que coger un Media/ Lista diferente

    Dim sDes As String                        ' Descripción de clientes
    Dim iCliMaster As Integer                 ' Código del Cliente que se deberá recorrer
    Dim iAlias As Integer                     ' Código de si el alias que solicita es de equipo o competición
    Dim nDias As Integer                      ' Número de días que debe contener el fichero RES.Xml
    Dim nEnvio As Integer                     ' Identificador del envío

  End Structure

  Public Structure tCompe

    Dim sSiglas As String                   ' Siglas
    Dim idDeporte As Short                  ' Código del Deporte
    Dim idCompe As Integer                 ' Código de la Competición
    Dim nbCompe As String               ' Nombre de la Competición
    Dim nbCompeOficial As String               ' Nombre Oficial de la Competición
    Dim Temporada As Short                  ' Temporada
    Dim idTipoCompe As Short                ' Código del Tipo de Competición
    Dim idTipoEquipo As Short               ' Código del Tipo de Equipo
    Dim Division As Short                   ' Código de la División
    Dim NJornadas As Short                  ' Número de Jornadas
    Dim idTipoClasificacion As Short        ' Tipo de Clasificación
    Dim idCompeUnico As Integer             ' Código de la Competición Única
    Dim idCompeElvitra As Integer              ' Código de la Competición Elvitra
    Dim idSeasonElvitra As Integer             ' Código de la Temporada para Elvitra
    Dim idDirectosElvitra As Integer           ' Código de los Directos para Elvitra
    Dim idTipoEstadio As Integer            ' Código de la Capacidad del Estadio
    Dim PuntosGanar As Short                ' Puntos hacia el ganador
    Dim PuntosEmpatar As Short              ' Puntos hacia el equipo que empata
    Dim PuntosPerder As Short               ' Puntos hacia el perdedor
    Dim idEstado As Short                   ' Estado de la competiciones
    Dim iNivelCompe As Short                ' Nivel de la competición temporada anterior(1), actual(2), ambas(3)
    Dim idCompeSDAPI As String              ' Código de la Competición SDAPI
    Dim idCompeUnicoRelacionadas As String        ' Lista de Competiciones Asociadas Separadas por coma.
    Dim ModalidesRelacionadas As String       ' Lista de Modalidades.
  End Structure

  '*********************************************************************************
  '** Types de generación de los nuevos ficheros XML de Resultados de Clasificación 	**
  '*********************************************************************************
  Public Structure tCLF_XML
    Dim idTabla As Integer
    Dim idEquipo As Integer
    Dim sWhereEQU As String
    Dim sSiglas As String
    Dim nbTabla As String
    Dim sPrefijo As String
    Dim iNroItems As Short
    Dim idProta As Short
    Dim idTipoFormato As Short
    Dim idTipoOrden As Short
    Dim sOrderBy As String
    Dim bdCompe As String
    Dim bdPpal As String
    Dim LstEquipos As String
    Dim idDep As Short
    Dim idTipoXml As Short
    Dim sColumnas As String
    Dim sSecciones As String
    Dim sChkFlow As String
    Dim sWhere As String
    Dim sMedias As String
    Dim idListaAttr As Short
    Dim sColumnasAttr As String
    Dim sSeccionesAttr As String
  End Structure


  '************************************************
  '** Types Generales de Manejo de los Resultados	**
  '************************************************


  Public Structure tEqu

    Dim idEquipo As Integer       ' Código del Equipo
    Dim nbEquipo As String     ' Nombre del Equipo
    Dim abrEquipo As String    ' Nombre del Equipo Abreviado
    Dim Pais As String         ' País que se está calculando
    Dim PaisCOI As String      ' Código COI del Pais
    Dim idEntrenador As Integer       ' Código del Entrenador
    Dim nbEntrenador As String 'Nombre del Entrenador

  End Structure

  Public Structure tJOR

    Dim idFas As Short
    Dim idJor As Short
    Dim sFec As String
    Dim sFecAyer As String
    Dim idTipoFas As Short
    Dim iNroCLF As Short
    Dim NGrupos As Short
    Dim sEtapa As String
    Dim NVictorias As Short
    Dim nbFase As String
    Dim idGP As Integer

  End Structure

  ''' <summary>
  ''' Structures are copied on assignment, so a copy of Datos_PAR does not see later changes to the
  ''' original. Its String fields are Nothing until set, not "".
  ''' </summary>
  Public Structure tPAR

    'Solo asi, para sobrePoner los códigos y no sobrePoner los nombres:
    Dim idCal As Integer       ' Código de calendario
    Dim idLoc As Integer       ' Código del equipo local
    Dim idVis As Integer       ' Código del equipo visitante

    '*
    '* se deja uno solo, el que tenga el de dentro
    Dim nbLoc As String     ' Nombre del Local, se queda con el que tiene el campo correcto
    Dim nbVis As String     ' Nombre del Visitante, se queda con el que tiene el campo correcto
    Dim idFas As Short         ' Código de la Fase
    Dim idJor As Short         ' Código de la Jornada
    Dim Grupo As String        ' Grupo
    Dim sFec As String         ' Fecha
    Dim sHor As String         ' Hora

  
    Dim sPaisL As String       ' Pais del Equipo Local
    Dim sPaisV As String       ' Pais del Equipo Visitante

    Dim nbEntLoc As String    ' Nombre del Entrenador Local
    Dim nbEntVis As String    ' Nombre del Entrenador Visitante
    Dim idEntLoc As Integer       ' Código del Entrenador Local
    Dim idEntVis As Integer       ' Código del Entrenador Visitante

    Dim idEstadio As Integer           ' Código del Estadio
    Dim nbEstadio As String    ' Nombre del Estadio
    Dim sCapaEstadio As String ' Capacidad del Estadio
    Dim sListaTV As String
    Dim iGSDirecto As Short

    '*
    '* Se informará solo el que se quede, el que tenga el de por medio
    Dim iPuestoFinal As Short
    Dim idLoc2 As Integer      ' Código del equipo Local 2
    Dim idVis2 As Integer      ' Código del equipo Visitante 2

    '*
    '* se deja uno solo, el que tenga el de dentro
    Dim nbLoc2 As String       ' Nombre del Local 2, se queda con el que tiene el campo correcto
    Dim nbVis2 As String       ' Nombre del Visitante 2, se queda con el que tiene el campo correcto

    Dim sPaisL2 As String       ' Pais del Equipo Local 2
    Dim sPaisV2 As String       ' Pais del Equipo Visitante 2

    ' ADD 27/02/2011
    ' Campos nuevos d la tabla de partidos
    Dim idEquipoLoc As Integer
    Dim idEquipoVis As Integer
    Dim idCalElvitra As Integer

    Dim idEstado As Short

    Dim iResLoc As Short
    Dim iResVis As Short

  End Structure

  ''' <summary>
  ''' This is a class, unlike tEqu, so items in List(Of claseEqu) are references and can be changed
  ''' in place. A field of a structure item in a List cannot be assigned through the indexer.
  ''' </summary>
  Public Class claseEqu

    Public idEquipo As Integer
    Public nbEquipo As String
    Public abrEquipo As String
    Public Pais As String
    Public PaisCOI As String

  End Class

  ''' <summary>
  ''' Chr(34) is a double quote and is allowed in a constant expression. The result is &lt;?xml
  ''' version="1.0" encoding="UTF-8" standalone="yes"?&gt;. Any file that starts with this header
  ''' must really be encoded as UTF-8 so that parsers read it correctly.
  ''' </summary>
  Public Const sCabeceraXml As String = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>"

  ''' <summary>
  ''' Declared as Object, so the value has to be converted before it is used as a String under
  ''' Option Strict.
  ''' </summary>
  Public version As Object = "2022-03-08-v1"

  ' VARIABLES MULTIEQUIPO 
  Public bErrorGenerando As Boolean
  Public streamWriter As StreamWriter

  '** LAS DE CONFIGURACION **
  Public Const DIR_CONFIG As String = "\Infofutbol\Config\"
  Public Const DIR_INFOFUTBOL As String = "\Infofutbol\BasesDatos\"
  Public Const FICHERO_CONFIG As String = "CFG_MYSQL_CONNECTION.Xml"
  Public Const DIR_INFOFUTBOL_CMP As String = "\Infofutbol\CMP\"
  ''' <summary>
  ''' Unlike its neighbours this path has no trailing backslash, so a separator must be added before
  ''' a file name is appended.
  ''' </summary>
  Public Const DIR_ESTADISTICAS As String = "\Infofutbol\Estadisticas"     '12-08-2009
  Public Const DIR_INFOFUTBOL_HISTORICO As String = "\Infofutbol\Historicos\"

  '* variables para conectarse por ODBC
  Public odbcMysql As OdbcConnection

  Public sql As String
  '* para escribir una línea bien
  Public sLinea As String
  '* para escribir una línea bien, segunda para un fichero
  Public sLinea2 As String

  Public Maquina As String
  Public Unidad_Servidor As String
  Public bExiste_Gral As Boolean
  Public bExiste_Flow As Boolean

  '* Modo de trabajo
  Public iModoTrabajo As Short
  Public Const MODO_TRABAJO_EN_LOCAL As Short = 1
  Public Const MODO_TRABAJO_EN_SERVIDOR As Short = 2

  '* Tipo de base de datos
  Public iTipo_BBDD As Integer
  Public Const BBDD_ACCESS_2003 As Integer = 1
  Public Const BBDD_ACCESS_97 As Integer = 2
  Public Const BBDD_SQLSERVER As Integer = 3
  Public Const BBDD_MYSQL As Integer = 4
  Public Const BBDD_ACCESS_2007 As Integer = 5

  '* Códigos de Deportes
  Public Const DEP_FUTBOL_MAS As Short = 1
  Public Const DEP_FUTBOL_FEM As Short = 101
  Public Const DEP_FUTSALA_MAS As Short = 2
  Public Const DEP_FUTSALA_FEM As Short = 102
  Public Const DEP_BC_MAS As Short = 3
  Public Const DEP_BC_FEM As Short = 103
  Public Const DEP_BM_MAS As Short = 4
  Public Const DEP_BM_FEM As Short = 104
  Public Const DEP_TENIS_MAS As Short = 12
  Public Const DEP_TENIS_FEM As Short = 112
  Public Const DEP_TENIS_MIX As Short = 212
  Public Const DEP_ATL_MAS As Short = 13
  Public Const DEP_ATL_FEM As Short = 113
  ''' <summary>
  ''' This group uses the same +100 and +200 steps (11, 111, 211), but here they separate different
  ''' disciplines, not men and women.
  ''' </summary>
  Public Const DEP_AUT As Short = 11
  Public Const DEP_RALLY As Short = 111
  Public Const DEP_DAKAR As Short = 211
  Public Const DEP_MOT As Short = 10
  Public Const DEP_CIC_MAS As Short = 9
  Public Const DEP_CIC_FEM As Short = 109
  Public Const DEP_VOL_MAS As Short = 5
  Public Const DEP_VOL_FEM As Short = 105
  Public Const DEP_VOP_MAS As Short = 18
  Public Const DEP_VOP_FEM As Short = 118
  Public Const DEP_BAD_MAS As Short = 19
  Public Const DEP_BAD_FEM As Short = 119
  Public Const DEP_BAD_MIX As Short = 219
  Public Const DEP_PADEL_MAS As Short = 72
  Public Const DEP_PADEL_FEM As Short = 172
  Public Const DEP_PADEL_MIX As Short = 272

  '* Tipos de Competición
  Public Const TIPO_LIGA As Short = 1
  Public Const TIPO_ELIMINATORIAS As Short = 2
  Public Const TIPO_AMISTOSOS As Short = 3
  Public Const TIPO_NBA As Short = 4
  Public Const TIPO_FECHAS As Short = 5
  Public Const TIPO_PLAYOFF As Short = 6
  Public Const TIPO_ETAPAS As Short = 7
  Public Const TIPO_RANKING As Short = 8
  Public Const TIPO_QUINIELA As Short = 10
  Public Const TIPO_COPADAVIS As Short = 11

  '* Acciones de partido
  Public Const ACCION_GOL As Short = 1
  Public Const ACCION_TARJETA_ROJA As Short = 2
  Public Const ACCION_GOL_PP As Short = 3
  Public Const ACCION_GOL_PENALTY As Short = 4
  Public Const ACCION_CAMBIO_SALE As Short = 5
  Public Const ACCION_CAMBIO_ENTRA As Short = 6
  Public Const ACCION_TARJETA_AMARILLA As Short = 7
  ''' <summary>
  ''' This value lies outside the 1 to 7 range of the other actions, so a range check on 1 to 7
  ''' leaves it out.
  ''' </summary>
  Public Const ACCION_FIN_PARTIDO As Short = 1007

  ''* variables para el fichero RES
  Public dsJugadoresAbr As DataSet
  Public dsPaises As DataSet

  ' *********************************************
  ' *********************************************
  ' ** PARÁMETROS AÑADIDOS PARA DLL VARIABLES 	**
  ' *********************************************
  ' *********************************************

  Public Structure tQUI

    Dim idJorIni As Short        ' Jornada de Inicio de la Quiniela
    Dim idJorFin As Short        ' Jornada de Fin de la Quiniela
    Dim sFecIni As String        ' Fecha de Inicio de la Quiniela
    Dim sFecFin As String        ' Fecha de Fin de la Quiniela

  End Structure

  Public Structure tQuiniela

    ' Incluyo Campos de Quiniela interna en Fichero CNF
    Dim sSigno_FIN As String     ' Signo final
    Dim sSigno_PRO As String     ' Signo provisional
    Dim idEstado As Short        ' Estado del partido
    Dim iResLoc As Short         ' Goles local
    Dim iResVis As Short         ' Goles visitante

  End Structure

  Public Structure tArbitros

    Dim idArbitro As Integer
    Dim nbArbitro As String

  End Structure

  '** LAS VARIABLES GLOBALES **
  Public Datos_DLL As tDll    ' Datos de la DLL que está llamando
  Public Datos_Param As tParam    ' Datos de los parámetros que está llamando
  Public Datos_Compe As tCompe          ' Datos de la Competición
  Public Datos_Equipo As tEqu          ' Datos de un equipo
  Public str_Datos_Equipo_Loc As tEqu   ' Datos del equipo local
  Public str_Datos_Equipo_Vis As tEqu   ' Datos del equipo visitante
  ''' <summary>
  ''' Stays Nothing until a New List is assigned.
  ''' </summary>
  Public Array_Equipos As List(Of claseEqu)    ' Array de Equipos de una Competición
  Public Datos_JOR As tJOR          ' Datos de una Jornada
  Public Datos_PAR As tPAR          ' Datos de un Partido
  Public Datos_QUI As tQUI          ' Datos de la quiniela para pasar al fichero CNF

  ' 05/03/2008
  Public Datos_CLF_XML As tCLF_XML          ' Parámetros para generar algunos ficheros XML de Clasificación

  '* Para generar el nombre del fichero
  Public CMJ_Jornada As Short
  Public CMJ_idEstadio As Integer
  Public CMJ_nbEstadio As String

  '** JOR = JORNADAS **
  Public Const sNodos_TPA_Ini As String = "<MIRARIX>,<DG,<Paises,<PAIS,<Teles,<TELE,<CatAgencia,<CAT,<TimeZones,<TZ"
  Public Const sNodos_TTV_Ini As String = "<MIRARIX>,<DG,<Teles,<TELE"
  Public Const sNodos_CRF_Ini As String = "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC"

  '* QUI = QUINIELA **
  Public Const sNodos_QUC_Ini As String = "<Quiniela>,<DG,<Jor,<Par"
  Public Const sNodos_QUJ_Ini As String = "<JornadaQuiniela>,<DG,<Jor,<Par"

  '** DCG = DETALLE COMPETICIÓN GENERAL **
  Public Const sNodos_DCG_Ini As String = "<CLF>,<DG,<Jugadores,<JUG"

  '* Detalle de ENTRENADOR *
  Public Const sNodos_DCO As String = "<CLF>,<DG,<Jugadores>,<CON,<JUG"

  '** CSF = CLASIFICACIONES **
  Public Const sNodos_CSF_Ini As String = "<Clasificaciones>,<DG,<CLF,<Equipo"

  Public Const sNodos_CSF_MOTOR_Ini As String = "<Clasificaciones>,<DG,<JOR,<CLF,<Puesto"

  '** CMP = COMPETICIÓN **
  Public Const sNodos_CMP_Ini As String = "<Competicion>,<DG,<Equipos,<Eq,<Jugadores,<Jg," & _
                                          "<Arbitros,<Ar,<Entrenadores,<En,<Presidentes,<Pr," & _
                                          "<Estadios,<Es,<Equipaciones,<Eqp"

  '** POP = DETALLE DE PARTIDO **
  Public Const sNodos_POP_Ini As String = "<Partido>,<DG,<EquipoLocal,<EquipoLocal,<EquipoVisitante"

  '** TCM = TABLAS DE COMPETICIONES **
  Public Const sNodos_TCM_Ini As String = "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM," & _
                                          "<ListaCompeticiones,<Competicion,<FASE"

  '** CONTROL DE FICHEROS LOG **
  Public Const DIRECTORIO_LOG As String = "\INFOFUTBOL\LOG\"
  Public FicheroLog As String             '* fichero log

  ''' <summary>
  ''' The code groups in this module reuse the same numbers: TIPO_PROTA_JUGADOR, TIPO_CLUBS,
  ''' TIPO_LIGA and TIPO_EQUIPOS are all 1. A value is only meaningful together with the group it is
  ''' compared against.
  ''' </summary>
  Public Const TIPO_PROTA_JUGADOR As Short = 1
  Public Const TIPO_URL_PILOTOS As Short = 7
  Public Const TIPO_URL_EQUIPOS As Short = 6    '* URL's

  Public Const TIPO_CLUBS As Short = 1          '* Motor de Ligas Europeas

  Public Const TIPO_SELECCIONES As Short = 2

  Public t_Columnas_Equipos() As tColumnas       '* todos los equipos de una clasificación
  Public t_Columnas_Jugadores() As tColumnas     '* todos los jugadores de una clasificación
  Public t_Columnas_Leyenda() As tColumnas       '* todos los JUGADORES de una competición

  '** CONTROL DE FICHEROS ESTADISTICAS **
  Public iTipoEstadisticas As Short             '* Tipo de Generación Fichero

  Public Const TIPO_EST_PARTIDO As Integer = 2
  Public Const TIPO_EST_GENERAL As Integer = 1

  '** PARA FICHEROS GENERALES DE EXTRACCIÓN **
  Public sFichero_XML As String
  Public sFichero_XML_FG As String
  ' 05/03/2008
  Public Structure tColumnas

    Dim Columna As String
    Dim attrPB3 As String
    Dim Descripcion As String

  End Structure
  ' Tipos de Alias
  Public Const ALIAS_COM As Short = 1
  Public Const ALIAS_EQU As Short = 2
  Public Const ALIAS_CIR As Short = 3
  Public Const ALIAS_CIU As Short = 4
  Public Const ALIAS_GPs As Short = 15

  Public Enum eTipoAlias
    Competicion = ALIAS_COM
    Equipo = ALIAS_EQU
    Equipo_Torneo_Liga = ALIAS_GPs
  End Enum

  ' Tipos de TCM
  Public Const XML_TIPO_TCM As String = "TCM"
  Public Const XML_TIPO_TCMF As String = "TCMF"
  Public Const XML_TIPO_TCMT As String = "TCMT"
  Public Const XML_TIPO_TC1 As String = "TC1"
  Public Const DEPORTE_FUTBOL As Short = 1
  Public Const DEPORTE_FUTSAL As Short = 101

  ' Deportes de Mdl_Xml_PRF
  Public Enum Ex_Tag
    Piratas
    Fight
  End Enum

  ' Tratamiento a las Compeciones
  Public Const ESTADO_COMPE_NO_FINALIZADO As Short = 0

  Public Signos_Quiniela As tQuiniela

  ''' <summary>
  ''' VB gives the upper bound, not the count, so this array has four elements, indices 0 to 3.
  ''' </summary>
  Public T_COMPE_MOTOS(3) As String
  Public T_COMPE_MOTOS_GANADOR(,) As String
  Public T_COMPE_MOTOS_ID_GANADOR(,) As String
  Public T_COMPE_MOTOS_HORARIO(,) As String
  Public T_COMPE_MOTOS_FECHAS(,) As String
  Public T_COMPE_MOTOS_UTC(,) As String

  ' *****************************************************************
  ' Utilizadas en WT_MKT_BBDD_CALENDARIO.Xml y WT_MKT_BBDD_FORMACIONES.Xml
  ' *****************************************************************

  Public Const sNodos_CNC_Ini As String = "<Calendario>,<DG,<Fase,<Jor,<Par,<Ptd"
  ''' <summary>
  ''' This list has the same six entries in the same order as sNodos_CNC_Ini, each with a slash
  ''' added. Keep both lists aligned whenever either one changes.
  ''' </summary>
  Public Const sNodos_CNC_Fin As String = "</Calendario>,</DG,</Fase,</Jor,</Par,</Ptd"

  Public sFichero_CNF As String
  Public sFichero_CNC As String

  ' ADD 09/08/2011
  Structure tJornada

    Dim iJor As Short
    Dim iFas As Short
    Dim iJorProx As Short
    Dim iFasProx As Short
    Dim iFasDto As Short
    Dim sFecProx As String

  End Structure

  Public Datos_Jornada As tJornada
  Public Datos_Arbitros() As tArbitros

  Public sVictorias_PlayOff As String ' Linea con las victorias para PlayOff

  Public ARRAY_PUNTOS_JORNADA(,) As String       '* array de la verdad

  Public Const PRF_NRO_MAX_CAL As Integer = 999 '* Va sumando al numero del idCalendario
  Public Const PRF_NRO_MAX As Integer = 999 '* Va sumando al numero del idCalendario

  '' para saber si esta generando estadísticas
  Public bEstadisticas As Boolean

  ' 01-04-2009
  ' Titulos de Tipos de Fases de Competiciones
  Public Const TEXT_PRELIMINAR As String = "1ª Ronda"
  Public Const TEXT_256AVOS As String = "2ª Ronda"
  Public Const TEXT_128AVOS As String = "3ª Ronda"
  Public Const TEXT_SESENTAICUATROAVOS As String = "4ª Ronda"
  Public Const TEXT_TREINTAIDOSAVOS As String = "5ª Ronda"
  Public Const TEXT_DIECISEISAVOS As String = "6ª Ronda"
  Public Const TEXT_OCTAVOS As String = "Octavos"
  Public Const TEXT_CUARTOS As String = "Cuartos"
  Public Const TEXT_SEMIFINALES As String = "Semifinales"
  Public Const TEXT_FINAL As String = "Final"
  Public Const TEXT_CONSOLACION As String = "Consolacion"
  Public iTipoFase As Short
  ''' <summary>
  ''' These are Integer while iTipoFase is Short. TIPO_FASE_PLAYOFF has the same value 6 as
  ''' TIPO_PLAYOFF, but it belongs to the phase-type group.
  ''' </summary>
  Public Const TIPO_FASE_ELIMINATORIAS_1P As Integer = 1
  Public Const TIPO_FASE_ELIMINATORIAS_2P As Integer = 2
  Public Const TIPO_FASE_LIGA As Integer = 3
  Public Const TIPO_FASE_PLAYOFF As Integer = 6

  '' variable para pasar el idSistema
  Public Datos_Equipo_idSistema As Short
  Public Datos_Equipo_idEquipacion As Short
  Public Datos_Equipo_Convocatoria As Short
  ' ADD 06/07/2012
  ' Para los ASTS de ELVITRA
  ' 0 = NO HAY DIRECTO
  ' 1 = TENÍAMOS EL DIRECTO CON GARBETO
  ' 2 = SÓLO TENEMOS DIRECTO DE ELVITRA
  Public Const GS_DIRECTO_NO As Short = 0
  Public Const GS_DIRECTO_SI_GARBETO As Short = 1
  Public Const GS_DIRECTO_SI_NARRA As Short = 3
  Public Const GS_DIRECTO_SI_ELVITRA As Short = 2
  ' Para el nuevo codigo de tratamiento de Secciones de XML
  Public Const TIPO_EQUIPOS As Integer = 1
  Public Const TIPO_JUGADORES As Integer = 2
  Public Const TIPO_ARBITROS As Integer = 3
  Public Const TIPO_PARTIDOS As Integer = 4
  Public Const TIPO_JORNADAS As Integer = 5
  Public Const TIPO_EVALUACION_JORNADA As Integer = 7
  Public Const TIPO_EVALUACION_COMPETI As Integer = 8
  Public Const TIPO_TEMPORADA As Integer = 9
  Public Const TIPO_JUGADORES_EQUIPOS As Integer = 10
  ' para orden por columna o por evaluación
  Public Const TIPO_ORDEN_NINGUNO As Integer = 0
  Public Const TIPO_ORDEN_EVALUACION As Integer = 1
  Public Const TIPO_ORDEN_COLUMNA As Integer = 2

  Public T_COM() As String
  Public T_COL() As String
  Public T_SEC() As String
  Public T_WHE() As String
  Public T_MED() As String
  Public T_FLOW() As String
  Public T_COL_ATTR() As String
  Public T_SEC_ATTR() As String
  Public T_TOTAL_TEMP() As Integer

  'MULTIEQUPO
  Public Array_Titulos_Fases(10) As String
  Public array_Equipacion(3) As String

  ''' <summary>
  ''' In VB.NET one As clause types every name in the list, so all of these are String and not just
  ''' lGF. The same holds for the lists on the lines below: all Integer, all Short or all String.
  ''' </summary>
  Public lPEF, lPGF, lPTF, lGFC, lPPC, lPJC, lGC, lPE, lPG, lPU, lPT, lPJ, lPP, lGF As String
  Public lPTC, lPGC, lPEC, lGCC, lPJF, lPPF, lGFF, lGCF As String
  Public iNPG, iNPP, iNPE As Integer
  Public iUPG_L, iUPG_V, iUPP_L, iUPP_V As Integer
  Public iUPE As Integer
  Public iGOL_FAV, iGOL_CON As Integer
  ''' <summary>
  ''' Both are Integer arrays. Like the other arrays declared without bounds here, they are Nothing
  ''' until ReDim sizes them, and indexing them before that throws NullReferenceException.
  ''' </summary>
  Public t_JO(), t_FA() As Integer
  Public t_GL(), t_GV(), t_DI(), t_TE() As Integer
  Public t_PL(), t_PV(), t_PuL(), t_PuV() As Integer
  Public t_FEC() As String
  Public iPosi, iPtos As Short
  Public bDobles As Boolean

  ' ADD 12-04-2013
  Public iNroItems_Maximo As Short
  ''' <summary>
  ''' Short, the same type as iNroItems_Maximo and tCLF_XML.iNroItems.
  ''' </summary>
  Public Const MAXIMO_ITEMS As Short = 30

  ' ADD 07/03/2013 PARTIDOS TV
  Public Const TV_CLASE_DIRECTOS As Integer = 1
  Public Const TV_CLASE_SERVICIOS As Integer = 2

  Public Const TV_TIPO_SIMPLE As Integer = 1
  Public Const TV_TIPO_COMPUESTA As Integer = 2

  Public Const TV_CATEG_MIRARIX As Integer = 1
  Public Const TV_CATEG_PROGRAMACION As Integer = 2

End Module
