Imports System.Data.Odbc

''' <summary>
''' Estado de cada llamada a Generar_Clasificacion, compartido por todos los modulos.
''' </summary>
Module DatosGenerales

    ' Unidades y directorios que recibe Generar_Clasificacion, y sParam partido por "&".
    Public Structure tDll
        Dim Unidad_Servidor As String
        Dim Unidad_Almacen As String
        Dim Unidad_OnLine As String
        Dim Directorio_Almacen As String
        Dim Directorio_OnLine As String
        Dim array_PARAM() As String
    End Structure

    ' Parametros de sParam: COM, FAS, JORINI, JORFIN, XML, XMLCODUNICO, CLFFIN y DEBUG.
    Public Structure tParam
        Dim idCompe As Integer
        Dim iCodFase As Short
        Dim iJorIni As Short
        Dim iJorFin As Short
        Dim iXml As Short
        Dim iXmlUnico As Integer
        Dim iClfFin As Short
        Dim idDebug As Short
    End Structure

    ' Datos de la competicion (tabla Competiciones).
    Public Structure tCompe
        Dim idCompe As Integer
        Dim idCompeUnico As Integer
        Dim Temporada As Short
        Dim nbCompe As String
        Dim idDeporte As Short
        Dim idTipoCompe As Short
        Dim idTipoEquipo As Short
        Dim Division As Short
    End Structure

    ' Fase, jornadas y tipo de la clasificacion que se calcula.
    Public Structure tClf
        Dim iCodFase As Short
        Dim iJorIni As Short
        Dim iJorFin As Short
        Dim iTipoClf As Short
        Dim TipoFase As Short
        Dim nJornadas As Short
        Dim pGanar As Short
        Dim pPerder As Short
        Dim pEmpatar As Short
        Dim bCargarElvitra As Boolean
        Dim bManual As Boolean
    End Structure

    Structure STR_STATS_ACCESS
        Dim url As String
        Dim key As String
        Dim secret As String
    End Structure

    ' Tipos de clasificacion de las liguillas de selecciones (DeshacerEmpateSelecciones). Los de
    ' todos contra todos son los que cuentan las fases desde la actual (13 a 16).
    Public Enum TiposLiguilla
        tpoLig_6_Equipos
        tpoLig_16_19_Equipos
        tpoLig_16_19_Equipos_Mini_Liga
        tpoLig_PlayOff
        tpoLigMad_PlayOff
        tpoLig_Todos_Contra_Todos_SoloCruces_de_Ida
        tpoLig_Mini_Liga_Titulo
        tpoLig_Todos_Contra_Todos_Ida_Vuelta = 13
        tpoLig_Todos_Contra_Todos_Ida = 14
        tpoLigMad_Todos_Contra_Todos_Ida_Vuelta = 15
        tpoLigMad_Todos_Contra_Todos_Ida = 16
    End Enum

    ' Valor de CLFFIN.
    Public Enum TipoClf_Select
        Clasificacion = 0
        Clasificacion_Fin = 1
    End Enum

    Public Datos_DLL As tDll
    Public Datos_Param As tParam
    Public strCompe As tCompe
    Public strClf As tClf
    Public StatsAccess As STR_STATS_ACCESS

    Public odbcMySQL As OdbcConnection
    Public odbcAdapter As OdbcDataAdapter

    Public FicheroLogGeneral As String = ""
    Public version As String = GetType(DatosGenerales).Assembly.GetName().Version.ToString()
    Public Fecha As String = ""
    Public DiscoLocal As String = "c:"
    Public MsgErrorParte1 As String = ""
    Public MensajeError As String = ""

End Module
