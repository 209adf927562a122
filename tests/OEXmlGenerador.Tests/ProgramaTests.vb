''' <summary>
''' The request generator started as a user starts it (under xvfb-run, from a working folder with the
''' sample configuration), on the database of the data source.
''' </summary>
Public Class ProgramaTests

    <Fact>
    Public Sub Programa_ArrancaLatidoPublicaDondeMiraElTransmisorYTerminaConLaOrdenDeParada()
        Dim sMaquina As String = UCase(My.Computer.Name)
        Using cn As New OdbcConnection("DSN=rallalin_allsports;")
            cn.Open()
            For Each sTabla As String In {"EnviosPendientes", "Competiciones", "CompeticionesFases", "Calendario"}
                EjecutarSql(cn, "DELETE FROM " & sTabla & " WHERE idCompe = 8200")
            Next
            EjecutarSql(cn, "DELETE FROM Seguridad WHERE FinCopia = 'GEX-VERSION-" & sMaquina & "'")
            EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (8200, 77, 'Liga', 2026, 1, 1, 2)")
            EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (8200, 1, 3, 2)")
            EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, nbLoc, nbVis, Fecha, Hora) VALUES (8200,1,1,1,'Alfa','Beta','20261201','2000')")
            EjecutarSql(cn, "INSERT INTO EnviosPendientes (idCompe, Siglas, Enviado) VALUES (8200,'CAL',0)")
            ' The README's arguments: the files are published where the transmitter picks them up.
            ArrancarYPararPrograma("gex_programa", "rallalin_allsports", "GEX", "OEXmlGenerador.exe", "MODOTRABAJO=1&DIR_ONLINE=\Drasara\Online\&TIEMPO_BUCLE=1")
            Assert.True(IO.File.Exists(OE_Dll_Clasificaciones.RutaLocal("c:\Drasara\Online\CNC_08200.Xml")))
            Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = 'GEX-VERSION-" & sMaquina & "'")))
        End Using
    End Sub

End Class
