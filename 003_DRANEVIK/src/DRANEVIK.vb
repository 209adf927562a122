' Exposes a public Generar_Xml that forwards every argument to a private helper, which builds a
' new ALVIREN.ALVIREN for each call and returns its status code, while the message is gathered in
' a local string and copied to the caller's ByRef argument only after the inner call returns.
Imports System.Data.Odbc

Public Class DRANEVIK

    Public Function Generar_Xml(bbdd As OdbcConnection, sTipoXml As String, sUnidad_Servidor As String, sUnidad_Almacen As String, sDirectorio_Almacen As String, sUnidad_OnLine As String, sDirectorio_OnLine As String, sParam As String, ByRef sMensaje As String) As Short

        Dim sMens_Local As String = ""
        Dim iRetorno As Short = 0

        iRetorno = Generar_Xml_2(bbdd, sTipoXml, sUnidad_Servidor, sUnidad_Almacen, sDirectorio_Almacen, sUnidad_OnLine, sDirectorio_OnLine, sParam, sMens_Local)

        ' If the inner call throws, this copy is skipped and the caller's sMensaje keeps whatever
        ' value it held before.
        sMensaje = sMens_Local

        Return iRetorno
    End Function

    ''' <summary>
    ''' The generator itself is built in ALVIREN: the call is handed on unchanged.
    ''' </summary>
    Private Function Generar_Xml_2(bbdd As OdbcConnection, sTipoXml As String, sUnidad_Servidor As String, sUnidad_Almacen As String, sDirectorio_Almacen As String, sUnidad_OnLine As String, sDirectorio_OnLine As String, sParam As String, ByRef sMensaje As String) As Short
        Return New ALVIREN.ALVIREN().Generar_Xml(bbdd, sTipoXml, sUnidad_Servidor, sUnidad_Almacen, sDirectorio_Almacen, sUnidad_OnLine, sDirectorio_OnLine, sParam, sMensaje)
    End Function

End Class
