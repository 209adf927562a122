''' <summary>
''' The importer started as a user starts it (under xvfb-run, from a working folder with the
''' sample configuration), on the database of the data source.
''' </summary>
Public Class ProgramaTests

    <Fact>
    Public Sub Programa_ArrancaHaceLosTicksYTerminaConLaOrdenDeParada()
        ArrancarYPararPrograma("importador_programa", "optaesp_allsports", "IMP-RES", "OE_IMP_RESULTADOS_64.exe", "MODOTRABAJO=1&TIEMPO_BUCLE=1")
    End Sub

End Class
