''' <summary>
''' The request generator started as a user starts it (under xvfb-run, from a working folder with the
''' sample configuration), on the database of the data source.
''' </summary>
Public Class ProgramaTests

    <Fact>
    Public Sub Programa_ArrancaLatidoYTerminaConLaOrdenDeParada()
        ArrancarYPararPrograma("gex_programa", "rallalin_allsports", "GEX", "OEXmlGenerador.exe", "MODOTRABAJO=1&DIR_ONLINE=LOCAL&TIEMPO_BUCLE=1")
        Dim sLog As String = IO.File.ReadAllText(OE_Dll_Clasificaciones.RutaLocal("c:\infofutbol\log\" & Now.ToString("yyyyMMdd") & "\OE_Xml_Generador_32.log"))
        Assert.Contains("Orden de parar ejecutada", sLog)
    End Sub

End Class
