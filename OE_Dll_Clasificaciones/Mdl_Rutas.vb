Imports System.IO

''' <summary>
''' Rutas de Windows (c:\Drasara\..., \Infofutbol\...) en el sistema de ficheros local.
''' </summary>
Public Module Mdl_Rutas

    ''' <summary>
    ''' En Windows devuelve la ruta tal cual. En otro sistema la \ pasa a ser /, una ruta que
    ''' empieza por \ o por la unidad (c:) queda dentro del directorio de trabajo (ruta completa,
    ''' para que "c:" no se lea como esquema de una URI), y cada parte que ya existe con otras
    ''' mayusculas se toma como existe. Una URL (con "://") se devuelve tal cual.
    ''' </summary>
    Public Function RutaLocal(ByVal sRuta As String) As String
        If sRuta Is Nothing OrElse Path.DirectorySeparatorChar = "\"c OrElse sRuta = "" OrElse sRuta.Contains("://") Then Return sRuta
        Dim sNueva As String = sRuta.Replace("\", "/")
        Dim sPartes() As String = sNueva.Split("/"c)
        Dim sResultado As String = If(sNueva.StartsWith("/") AndAlso Not sRuta.StartsWith("\"), "", Directory.GetCurrentDirectory().TrimEnd("/"c))
        Dim bExiste As Boolean = True
        For Each sParte As String In sPartes
            If sParte <> "" AndAlso sParte <> "." AndAlso sParte <> ".." AndAlso bExiste Then
                Dim sDir As String = If(sResultado = "", "/", sResultado)
                If Not Directory.Exists(sDir & "/" & sParte) AndAlso Not File.Exists(sDir & "/" & sParte) Then
                    Dim sEncontrada As String = Nothing
                    If Directory.Exists(sDir) Then
                        For Each sEntrada As String In Directory.GetFileSystemEntries(sDir)
                            If String.Equals(Path.GetFileName(sEntrada), sParte, StringComparison.OrdinalIgnoreCase) Then sEncontrada = Path.GetFileName(sEntrada) : Exit For
                        Next
                    End If
                    If sEncontrada Is Nothing Then bExiste = False Else sParte = sEncontrada
                End If
            End If
            If sParte <> "" Then sResultado = sResultado & "/" & sParte
        Next
        If sNueva.EndsWith("/") AndAlso Not sResultado.EndsWith("/") Then sResultado = sResultado & "/"
        Return sResultado
    End Function

End Module
