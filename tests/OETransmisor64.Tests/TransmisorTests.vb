Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones

''' <summary>
''' The transmitter started as a user starts it, delivering a dropped file and a remote-send row
''' to FTP, SFTP (password and key) and the four HTTP forms, on the servers stubs/start.sh starts.
''' </summary>
Public Class TransmisorTests

    <Fact>
    Public Sub Programa_EntregaLocalYRemotoPorFtpSftpYHttpYParaConLaOrden()
        Dim sDir As String = CarpetaTrabajo("transmisor")
        PonerConfiguracion()
        Dim sMaquina As String = My.Computer.Name
        Dim sFtp As String = IO.Path.Combine(RaizProyecto, "run", "ftp", "trs")
        Dim sRecibidos As String = IO.Path.Combine(RaizProyecto, "run", "stub", "recibidos")
        ' The FTP target is recreated empty, so both files found there come from this run.
        If IO.Directory.Exists(sFtp) Then IO.Directory.Delete(sFtp, True)
        IO.Directory.CreateDirectory(sFtp)
        ' The received HTTP bodies are not cleared, so the count before the run is kept and the
        ' HTTP check compares the difference.
        Dim iPostsAntes As Integer = IO.Directory.GetFiles(sRecibidos, "*.body").Length
        For Each f As String In IO.Directory.GetFiles("/home/sftpuser", "*.Xml")
            IO.File.Delete(f)
        Next
        Using cn As New OdbcConnection("DSN=rallalin_allsports;")
            cn.Open()
            ' Removes rows left by earlier runs, including stop and state rows for this machine.
            For Each sSql As String In {"DELETE FROM Clientes WHERE idCliente BETWEEN 601 AND 608", "DELETE FROM Servicios WHERE idCliente BETWEEN 601 AND 608",
                                        "DELETE FROM Envios_Envios WHERE idCliente BETWEEN 601 AND 608", "DELETE FROM Envios_Resultados", "DELETE FROM Envios_Ficheros",
                                        "DELETE FROM Noticias WHERE idSeccion IN (101, 50000)", "DELETE FROM Seguridad WHERE FinCopia LIKE '%TRS-" & sMaquina & "'",
                                        "DELETE FROM Televisiones WHERE idTV = 5", "DELETE FROM ServidorMySql WHERE `password` = 'OE_TRANSMISOR_PARAM'"}
                EjecutarSql(cn, sSql)
            Next
            ' 601 and 608 are FTP clients. 608 points to port 1, where no server is started. 602
            ' uses SFTP with a password, and 604 uses SFTP with an empty password and 1 in the
            ' last column.
            EjecutarSql(cn, "INSERT INTO Clientes (idCliente, nbCliente, idTipoEnvio, Envio_Ftp_Host, Envio_Ftp_Puerto, Envio_Ftp_Usuario, Envio_Ftp_Password, Envio_Ftp_Directorio, Envio_Ftp_ftps) VALUES " &
                        "(601,'ClienteFtp',1,'127.0.0.1','2121','ftplog','ftplog','trs',0),(608,'ClienteCaido',1,'127.0.0.1','1','ftplog','ftplog','trs',0),(602,'ClienteSftp',4,'127.0.0.1','2222','sftpuser','sftpuser','',0),(604,'ClienteSftpClave',4,'127.0.0.1','2222','sftpuser','','',1)")
            ' Four HTTP clients of types 2, 5, 6 and 7, each with its own URL.
            EjecutarSql(cn, "INSERT INTO Clientes (idCliente, nbCliente, idTipoEnvio, Envio_Http_Url, Envio_Http_Usuario, Envio_Http_Password) VALUES " &
                        "(603,'ClienteHttp',2,'http://127.0.0.1:8099/cliente603','u','p'),(605,'ClienteHttp5',5,'http://127.0.0.1:8099/cliente605','u','p'),(606,'ClienteHttp6',6,'http://127.0.0.1:8099/cliente606','u','p'),(607,'ClienteHttp7',7,'http://127.0.0.1:8099/cliente607','u','p')")
            ' Every client receives CNC for 8100. Only 601 also receives TTV for 9999.
            EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe) VALUES (601,'CNC',8100),(602,'CNC',8100),(603,'CNC',8100),(604,'CNC',8100),(605,'CNC',8100),(606,'CNC',8100),(607,'CNC',8100),(608,'CNC',8100),(601,'TTV',9999)")
            ' 608's server is down: after one retry, its notices (several lines each) reach Noticias.
            EjecutarSql(cn, "UPDATE Clientes SET emailError = 1, emailErrorAdd = 'cliente@localhost' WHERE idCliente = 608")
            ' One retry before 608's failure is reported.
            EjecutarSql(cn, "INSERT INTO ServidorMySql (`host`,`user`,`password`,`option`) VALUES ('GENERIC','MAX_REINTENTOS','OE_TRANSMISOR_PARAM','1')")
            Using cmd As New OdbcCommand("INSERT INTO Noticias (idSeccion, idAccion, Noticia) VALUES (101, 604, ?)", cn)
                ' The key file's text is stored as a Noticias row whose idAccion is 604, the
                ' key-based SFTP client.
                cmd.Parameters.AddWithValue("@Noticia", IO.File.ReadAllText(IO.Path.Combine(RaizProyecto, "run", "sftp", "id_rsa")))
                cmd.ExecuteNonQuery()
            End Using
            ' A remote send: the generator queues a file for the transmitter (REMOTO).
            EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (5, 'Canal Cinco', 'C5', 1)")
            ' IGNORE keeps an existing competition 9999 instead of failing.
            EjecutarSql(cn, "INSERT IGNORE INTO Competiciones (idCompe, nbCompe) VALUES (9999, 'Listas')")
            Dim sMensaje As String = ""
            ' Generar_Xml is expected to return 0. The file it queues arrives as TTV_09999.Xml,
            ' with the id padded to five digits as in CNC_08100.Xml.
            Assert.Equal(0, CInt(New Global.DRANEVIK.DRANEVIK().Generar_Xml(cn, "TTV", "c:", "c:", "\Drasara\Flash\", "7", "REMOTO", "COM=9999", sMensaje)))
            ' A local file dropped in the Online folder.
            IO.Directory.CreateDirectory(RutaLocal("c:\Drasara\Online"))
            IO.File.WriteAllText(IO.Path.Combine(RutaLocal("c:\Drasara\Online"), "CNC_08100.Xml"),
                                 "<?xml version=""1.0"" encoding=""UTF-8""?><Calendario><DG ID=""8100"" DEP=""1"" IDUNICO=""77"" TEMP=""2026"" FN=""CNC_08100.Xml"" FG=""CNC_08100.Xml""></DG></Calendario>")

            ' xvfb-run -a picks a free display, so the program can run without a desktop session.
            Dim psi As New ProcessStartInfo("xvfb-run", "-a mono """ & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OE_Transmisor_64.exe") & """")
            psi.UseShellExecute = False
            psi.WorkingDirectory = sDir
            Using p As Process = Process.Start(psi)
                Try
                    Assert.True(Esperar(Function() IO.File.Exists(IO.Path.Combine(sFtp, "CNC_08100.Xml")) AndAlso IO.File.Exists(IO.Path.Combine(sFtp, "TTV_09999.Xml")), 150), "FTP")
                    ' Checked without waiting, after both FTP files are in place.
                    Assert.True(IO.File.Exists("/home/sftpuser/CNC_08100.Xml"), "SFTP")
                    ' At least four new bodies, one per HTTP client 603, 605, 606 and 607.
                    Assert.True(Esperar(Function() IO.Directory.GetFiles(sRecibidos, "*.body").Length - iPostsAntes >= 4, 30), "HTTP")
                    ' Results are flushed from the per-minute files once the minute has passed.
                    Assert.True(Esperar(Function() CInt(Escalar(cn, "SELECT COUNT(DISTINCT idCliente) FROM Envios_Envios WHERE idCliente BETWEEN 601 AND 607 AND Resultado = 0")) = 7, 150), "Envios_Envios")
                    Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Envios_Resultados WHERE idCliente = 1000 AND Finalizado = 100")))
                    ' A notice naming the unreachable client appears after its retry.
                    Assert.True(Esperar(Function() CInt(Escalar(cn, "SELECT COUNT(*) FROM Noticias WHERE idSeccion = 50000 AND Noticia LIKE '%ClienteCaido%'")) > 0, 150), "Noticias")
                    ' Stop order for this machine.
                    EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('PARAR-TRS-" & sMaquina & "', 'x')")
                    ' Once idle, the database is looked at every 40 ticks of 3 s: one round of about 2 minutes
                    ' sees the order, the next one ends the process.
                    Assert.True(p.WaitForExit(330000), "el transmisor no ha parado")
                Finally
                    ' xvfb-run's child is the program itself.
                    If Not p.HasExited Then Process.Start("pkill", "-f OE_Transmisor_64.exe").WaitForExit()
                    ' The parameter row is removed even when an assert fails.
                    EjecutarSql(cn, "DELETE FROM ServidorMySql WHERE `password` = 'OE_TRANSMISOR_PARAM'")
                End Try
            End Using
            ' After stopping, a PARADO row exists for this machine.
            Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'PARADO-TRS-" & sMaquina & "'")))
            ' The upper-case TRS row for this machine is no longer present.
            Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = 'TRS-" & UCase(sMaquina) & "'")))
            ' Each notice once, with its line breaks.
            Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) - COUNT(DISTINCT Noticia) FROM Noticias WHERE idSeccion = 50000")))
            ' At least one notice about ClienteCaido keeps a line feed, CHAR(10).
            Assert.True(CInt(Escalar(cn, "SELECT COUNT(*) FROM Noticias WHERE idSeccion = 50000 AND Noticia LIKE '%ClienteCaido%' AND Noticia LIKE CONCAT('%', CHAR(10), '%')")) > 0)
        End Using
    End Sub

End Class
