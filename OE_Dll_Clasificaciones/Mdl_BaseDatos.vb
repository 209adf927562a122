Imports System.Data.Odbc
Imports System.Runtime.CompilerServices

''' <summary>
''' Apertura de la base de datos comun a todos los programas: ODBCconnection es OdbcConnection.
''' </summary>
Public Module Mdl_BaseDatos

    ''' <summary>
    ''' Abre una conexion por el origen de datos ODBC sBBDD y la devuelve abierta. Usuario y clave
    ''' vacios son los del origen de datos. iTipo, sAcceso y b64 no cambian el origen de datos.
    ''' </summary>
    <Extension>
    Public Function OpenDatabase(ByVal cn As OdbcConnection, ByVal sUser As String, ByVal sPwd As String, ByVal sBBDD As String, ByVal iTipo As Integer, ByVal sAcceso As String, Optional ByVal b64 As Boolean = True) As OdbcConnection
        Dim sCadena As String = "DSN=" & sBBDD & ";"
        If sUser <> "" Then sCadena = sCadena & "UID=" & sUser & ";PWD=" & sPwd & ";"
        Dim cnNueva As New OdbcConnection(sCadena)
        cnNueva.Open()
        Return cnNueva
    End Function

End Module
