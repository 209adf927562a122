' Builds request bodies and header strings for several HTTP delivery formats, each from the
' arrServicios entry at a given index. EnviarAEvtetia makes an ampersand-joined form body with an
' embedded JSON object and the URL-encoded file; EnviarAPrisa makes a multipart/form-data body
' split by the boundary constant from Mdl_Globales; HeaderParaEnviarComoEvtetia makes
' '#'-separated metadata pairs. The lookup helpers here turn the service's sport id and acronym
' into feed codes, and the Evtetia builders add a local timestamp with a UTC offset in seconds.
' arrServicios must be filled and the index in range before any call, and none of these functions
' sends anything itself.
Imports System.IO
Imports System.Text
Imports System.Web

Module Mdl_Http_Raros 'en este modulo guardo las cosas raras que me mandan los clientes que hay que enviar a traves de POST

    '---------------------------------------------------------
    '   Procedimiento     : EnviarAEvtetia
    '
    '   Descripcion       : Monta los datos a pasar y llama a una función para hacer el envío por Metodo POST
    '
    '---------------------------------------------------------
    Public Function EnviarAEvtetia(ByVal indiceElemento As Integer) As String

        ' Accumulates the whole body; only the content value is URL-encoded, and every other value
        ' is inserted as it is.
        Dim strDatosAEnviar As String
        Dim strSiglasElvitra As String


        ' Built as yyyyMMdd, then "T" and HHmmss, then a comma, the offset in seconds and a
        ' literal "Z", e.g. 14:30:05 at UTC+1 ends in "T143005,3600Z".
        Dim sTS As String           ' tiempo en iso 8601

        ' The clock is read once into dtAhora, so the date and time parts all come from the same
        ' instant.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sTS = Format(dtAhora.Year, "0000") & Format(dtAhora.Month, "00") & Format(dtAhora.Day, "00")

        sTS = sTS & "T" & Format(dtAhora.Hour, "00") & Format(dtAhora.Minute, "00") & Format(dtAhora.Second, "00")

        ' GetOffsetTime returns an Integer; Trim turns it into text, so a negative offset keeps
        ' its minus sign.
        sTS = sTS & "," & Trim(GetOffsetTime) & "Z"

        strDatosAEnviar = "defaultFilename="
        strDatosAEnviar = strDatosAEnviar & arrServicios(indiceElemento).nbServicio
        ' The digest is the MD5 of the service name string, not of the file content.
        strDatosAEnviar = strDatosAEnviar & "&messageDigest=" & MD5EncryptPass(arrServicios(indiceElemento).nbServicio)
        strDatosAEnviar = strDatosAEnviar & "&productionServer=gsserver2"

        ' For a sport id other than 9 or 109 this is an empty string, so the module name and
        ' feedType end with nothing after the dot or equals sign.
        strSiglasElvitra = GetSiglasElvitra(indiceElemento)

        strDatosAEnviar = strDatosAEnviar & "&productionServerModule=ElvitraSpain.Transmitter." & strSiglasElvitra

        strDatosAEnviar = strDatosAEnviar & "&feedParameters="
        strDatosAEnviar = strDatosAEnviar & "{"

        ' The JSON object is written by hand: values go between quotes without escaping, so a
        ' quote inside FG or FN would end up in the object as is.
        strDatosAEnviar = strDatosAEnviar & """callback_module"":""ElvitraSpain.Transmitter." & strSiglasElvitra & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_feed_type"":""" & Trim(arrServicios(indiceElemento).SiglasServicio) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_year_comp_id"":""" & Trim(arrServicios(indiceElemento).idCompe) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_sport_id"":""" & Trim(CStr(arrServicios(indiceElemento).idDep)) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_comp_id"":""" & Trim(CStr(arrServicios(indiceElemento).idCompeUnico)) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_season_id"":""" & Trim(CStr(arrServicios(indiceElemento).idTemp)) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_fg"":""" & arrServicios(indiceElemento).FG & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_fn"":""" & arrServicios(indiceElemento).FN & """"

        strDatosAEnviar = strDatosAEnviar & "}"


        ' Fixed delivery settings that do not depend on the service.
        strDatosAEnviar = strDatosAEnviar & "&deliveryType=latest"
        strDatosAEnviar = strDatosAEnviar & "&mimeType=text/xml"
        strDatosAEnviar = strDatosAEnviar & "&encoding=UTF8"
        strDatosAEnviar = strDatosAEnviar & "&feedType=" & strSiglasElvitra

        strDatosAEnviar = strDatosAEnviar & "&seasonId=" & Trim(arrServicios(indiceElemento).idTemp)
        strDatosAEnviar = strDatosAEnviar & "&competitionId=" & Trim(arrServicios(indiceElemento).idCompeUnico)
        ' Sends "18" for sport ids 9 and 109, otherwise the id itself, while v_sport_id inside the
        ' JSON always carries the raw idDep.
        strDatosAEnviar = strDatosAEnviar & "&sportId=" & GetDeporteElvitra(indiceElemento)

        strDatosAEnviar = strDatosAEnviar & "&productionServerTimeStamp=" & sTS

        ' Matchday and gameId are added only when set, so an empty field leaves the parameter out
        ' entirely rather than sending it empty.
        If Not arrServicios(indiceElemento).ValdeMatchDay = "" Then
            strDatosAEnviar = strDatosAEnviar & "&matchday=" & Trim(arrServicios(indiceElemento).ValdeMatchDay)
        End If

        If Not arrServicios(indiceElemento).ValdeGameId = "" Then
            strDatosAEnviar = strDatosAEnviar & "&gameId=" & Trim(arrServicios(indiceElemento).ValdeGameId)
        End If


        ' Content must stay last and is the only URL-encoded value, so any ampersand in the file
        ' cannot split the body.
        strDatosAEnviar = strDatosAEnviar & "&content=" & GetFileInStringUrlEncoded(arrServicios(indiceElemento).Archivo)


        Return strDatosAEnviar

    End Function

    ''' <summary>
    ''' Returns a multipart/form-data body with five text fields and one file part, all using the
    ''' boundary constant; the caller's Content-Type header must name the same boundary.
    ''' </summary>
    Public Function EnviarAPrisa(ByVal indiceElemento As Integer) As String

        Dim strMultipart As String
        Dim strCodigoElvitra As String
        Dim strFileInString As String

        strMultipart = ""
        ' Each part is "--boundary", its headers, an empty line, then the value, all ending in
        ' CRLF.
        strMultipart = strMultipart & "--" & boundary & vbCrLf
        strMultipart = strMultipart & "Content-Disposition: form-data; name=""ID_COMP""" & vbCrLf
        strMultipart = strMultipart & vbCrLf & Trim(arrServicios(indiceElemento).idCompeUnico) & vbCrLf

        strMultipart = strMultipart & "--" & boundary & vbCrLf
        strMultipart = strMultipart & "Content-Disposition: form-data; name=""ID_TEMP""" & vbCrLf
        strMultipart = strMultipart & vbCrLf & Trim(arrServicios(indiceElemento).idTemp) & vbCrLf

        strMultipart = strMultipart & "--" & boundary & vbCrLf
        strMultipart = strMultipart & "Content-Disposition: form-data; name=""ID_DEP""" & vbCrLf
        strMultipart = strMultipart & vbCrLf & Trim(arrServicios(indiceElemento).idDep) & vbCrLf

        strMultipart = strMultipart & "--" & boundary & vbCrLf
        strMultipart = strMultipart & "Content-Disposition: form-data; name=""TIPO_FICH""" & vbCrLf
        strMultipart = strMultipart & vbCrLf & arrServicios(indiceElemento).SiglasServicio & vbCrLf

        strMultipart = strMultipart & "--" & boundary & vbCrLf
        strMultipart = strMultipart & "Content-Disposition: form-data; name=""ID_COMP_TEMP""" & vbCrLf
        strMultipart = strMultipart & vbCrLf & Trim(arrServicios(indiceElemento).idCompe) & vbCrLf

        ' Opens the file part; its headers depend on the service acronym below.
        strMultipart = strMultipart & "--" & boundary & vbCrLf

        Dim ftype As String = "text/html; charset=""UTF-8"""
        Dim fname As String = "fn"

        ' Only "CGF" services use FG as the uploaded file name; every other acronym uses FN.
        If arrServicios(indiceElemento).SiglasServicio = "CGF" Then
            strMultipart = strMultipart & "Content-Disposition: form-data; name=""files""; filename=""" & arrServicios(indiceElemento).FG & """" & vbCrLf
        Else
            strMultipart = strMultipart & "Content-Disposition: form-data; name=""files""; filename=""" & arrServicios(indiceElemento).FN & """" & vbCrLf
        End If

        ' Declared as text/html with UTF-8 even though the content is taken from the service's
        ' file as it is.
        strMultipart = strMultipart & "Content-Type: " & ftype & vbCrLf & vbCrLf

        strFileInString = GetFileInStringPrisa(arrServicios(indiceElemento).Archivo)

        strMultipart = strMultipart & "" & strFileInString & vbCrLf

        ' The closing delimiter "--boundary--" ends the body, with an extra CRLF before it after
        ' the file content.
        strMultipart = strMultipart & vbCrLf & "--" & boundary & "--" & vbCrLf

        Return strMultipart

    End Function

    '---------------------------------------------------------
    '   Procedimiento     : MD5EncryptPass
    '
    '   Descripcion       : Devuelve el MD5 de un string,
    '
    '---------------------------------------------------------
    Private Function MD5EncryptPass(ByVal StrPass As String) As String

        ' Hashes the UTF-8 bytes of the input and returns 32 lowercase hex characters.
        Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim StrResp As String = ""
        Dim i As Integer

        Dim BytesToHash() As Byte
        Dim HashByte() As Byte
        'Pasamos el string a una matriz de bytes
        BytesToHash = System.Text.Encoding.UTF8.GetBytes(StrPass)
        'Pasamos la matriz de bytes para que nos devuelva el md5
        HashByte = md5Obj.ComputeHash(BytesToHash)

        'Liberamos buffer MD5
        md5Obj.Clear()

        ' Tenemos el md5 en una matriz de bytes
        ' para pasarlo a string heamos de hacer lo que vamos a ver seguidamente
        For i = 0 To HashByte.Length - 1
            ' ToString("x") drops the leading zero, so PadLeft restores two digits per byte, e.g.
            ' 10 gives "a" and then "0a".
            StrResp &= HashByte(i).ToString("x").PadLeft(2, "0")
        Next

        'Devolvemos el hash
        Return StrResp

    End Function


    '---------------------------------------------------------
    '   Procedimiento     : GetFileInStringPrisa
    '
    '   Descripcion       : Lee el contenido de un File y lo retorna en un String , sin hacerle encoding
    '
    '---------------------------------------------------------
    Public Function GetFileInStringPrisa(ByVal szfile As String) As String

        Dim bSource() As Byte
        Dim sResult As String

        ' The stored file name is passed through RutaLocal before reading.
        bSource = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))

        sResult = ""

        ' The bytes are decoded as UTF-8 with no further encoding, so the text goes into the
        ' multipart body unchanged.
        sResult = System.Text.Encoding.UTF8.GetString(bSource) 'Contenido del archivo de la plantilla.

        Return sResult

    End Function

    '---------------------------------------------------------
    '   Procedimiento     : GetFileInStringUrlEncoded
    '
    '   Descripcion       : Lee el contenido de un File y lo retorna en un String con Encoding UrlEncoded
    '
    '---------------------------------------------------------
    Public Function GetFileInStringUrlEncoded(ByVal szfile As String) As String

        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        ' UrlEncode on the raw bytes encodes each byte directly with no charset conversion, and
        ' spaces become "+".
        Dim content As String = HttpUtility.UrlEncode(My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile)))

        Return content

    End Function


    '---------------------------------------------------------
    '   Procedimiento     : GetOffsetTime
    '
    '   Descripcion       : Devuelve  el OffSet de la fecha actual en segundos
    '
    '---------------------------------------------------------
    Public Function GetOffsetTime() As Integer

        Dim tz As TimeZone
        Dim d As DateTime
        Dim iYear As Integer
        Dim ts As TimeSpan
        Dim DesplazamintoEnSegundos As Integer


        ' GetUtcOffset for the current moment includes daylight saving, so the result changes when
        ' it starts or ends.
        tz = TimeZone.CurrentTimeZone
        d = Date.Now
        iYear = d.Year

        ts = tz.GetUtcOffset(d)
        ' Converted to seconds, e.g. an offset of +2 hours gives 7200 and −3 hours gives −10800.
        DesplazamintoEnSegundos = ts.Hours * 3600 + ts.Minutes * 60 + ts.Seconds

        Return DesplazamintoEnSegundos

    End Function

    '---------------------------------------------------------
    '   Procedimiento     : GetSiglasElvitra
    '
    '-----------------------------------------------------------------------
    Public Function GetSiglasElvitra(ByVal indiceElemento As Integer) As String


        Dim strSiglas As String

        strSiglas = ""


        ' Sports 9 and 109 have empty cases so they fall through to the acronym lookup; any other
        ' sport jumps to Siguiente and returns "".
        Select Case arrServicios(indiceElemento).idDep
            Case 9

            Case 109

            Case Else
                GoTo Siguiente
        End Select


        ' Maps service acronyms to feed codes, e.g. "CSF" gives "CY3".
        Select Case arrServicios(indiceElemento).SiglasServicio

            Case "CNC"
                strSiglas = "CY1"

            Case "CSF"
                strSiglas = "CY3"

            Case "POB"
                strSiglas = "CY9"

            Case "CMP"
                strSiglas = "CY40"

            Case "CGF"
                strSiglas = "CY4"

            Case "CCO"
                strSiglas = "CY10"

            Case "DCO"
                strSiglas = "CY15"

            ' An unknown acronym returns the text "ERROR", which callers put into the request as
            ' if it were a code.
            Case Else
                strSiglas = "ERROR"

        End Select

Siguiente:


        Return strSiglas

    End Function

    '---------------------------------------------------------
    '   Procedimiento     : GetDeporteElvitra
    '
    '-----------------------------------------------------------------------

    Public Function GetDeporteElvitra(ByVal indiceElemento As Integer) As String

        Dim strDeporte As String

        strDeporte = ""

        ' The same sport test as GetSiglasElvitra: ids 9 and 109 take the fixed value, every other
        ' id jumps to Siguiente.
        Select Case arrServicios(indiceElemento).idDep
            Case 9

            Case 109

            Case Else
                GoTo Siguiente
        End Select

        ' Both 9 and 109 return "18" here and never reach the label.
        strDeporte = "18"

        Return strDeporte


Siguiente:
        ' Any other sport returns its own id as text, e.g. idDep 5 gives "5".
        strDeporte = Trim(arrServicios(indiceElemento).idDep)


        Return strDeporte
    End Function

    '---------------------------------------------------------
    '   Funcion           : GetHostFromUrl
    '                               
    '   Coments           : Extrae el Host de una URL con protocolo.
    '                               
    '-------------------------------------------------------------------------
    Public Function GetHostFromUrl(ByVal urlEnvio As String) As String

        ' pos is an Int16 holding the 1-based position from InStr, with 0 when nothing is found.
        Dim pos As Int16
        Dim aux As String
        Dim Respuesta As String

        Respuesta = ""

        'Quitamos el protocolo si exsite
        pos = InStr(urlEnvio, "//")

        If pos <> 0 Then
            aux = Mid$(urlEnvio, pos + 2)
        Else
            aux = urlEnvio
        End If

        'Quitamos el puerto en caso de que exista

        pos = InStr(aux, ":")

        ' Cutting at the first ":" drops the port and any path after it, e.g. "host:8080/a" gives
        ' "host".
        If pos <> 0 Then
            aux = Mid$(aux, 1, pos - 1)
        Else
            ' Only reached without a colon: "host/a/b" gives "host", and a plain "host" is
            ' returned unchanged.
            pos = InStr(aux, "/")  'Si no hay puerto podemos eliminar el folder de la URL si lo hay.
            If pos <> 0 Then
                aux = Mid$(aux, 1, pos - 1)
            End If
        End If

        Respuesta = aux

        Return Respuesta

    End Function

    ''' <summary>
    ''' Returns metadata as name:value pairs joined by '#', with the sport id fixed at 18 whatever
    ''' the service's sport.
    ''' </summary>
    Public Function HeaderParaEnviarComoEvtetia(ByVal indiceElemento As Integer) As String


        Dim strDatosAEnviar As String
        Dim strSiglasElvitra As String

        Dim sTS As String           ' tiempo en iso 8601

        ' The clock is read separately for each part, so the date and time pieces come from
        ' consecutive reads, not one instant.
        sTS = Format(My.Computer.Clock.LocalTime.Year, "0000") & Format(My.Computer.Clock.LocalTime.Month, "00") & Format(My.Computer.Clock.LocalTime.Day, "00")

        sTS = sTS & "T" & Format(My.Computer.Clock.LocalTime.Hour, "00") & Format(My.Computer.Clock.LocalTime.Minute, "00") & Format(My.Computer.Clock.LocalTime.Second, "00")

        ' The suffix uses the same format as EnviarAEvtetia: a comma, the UTC offset in seconds,
        ' then "Z".
        sTS = sTS & "," & Trim(GetOffsetTime) & "Z"

        strSiglasElvitra = GetSiglasElvitra(indiceElemento)

        strDatosAEnviar = ""

        ' Unlike EnviarAEvtetia this output has no file content, digest or delivery settings; it
        ' carries only the metadata pairs.
        strDatosAEnviar = strDatosAEnviar & "x-meta-sport-id:18"
        strDatosAEnviar = strDatosAEnviar & "#x-meta-feed-type:" & Trim(strSiglasElvitra)
        strDatosAEnviar = strDatosAEnviar & "#x-meta-competition-id:" & Trim(arrServicios(indiceElemento).idCompeUnico)
        strDatosAEnviar = strDatosAEnviar & "#x-meta-season-id:" & Trim(arrServicios(indiceElemento).idTemp)

        If Not arrServicios(indiceElemento).ValdeMatchDay = "" Then
            strDatosAEnviar = strDatosAEnviar & "#x-meta-matchday:" & Trim(arrServicios(indiceElemento).ValdeMatchDay)
        End If

        If Not arrServicios(indiceElemento).ValdeGameId = "" Then
            strDatosAEnviar = strDatosAEnviar & "#x-meta-game-id:" & Trim(arrServicios(indiceElemento).ValdeGameId)
        End If

        ' The default file name is the service name untrimmed, as in EnviarAEvtetia.
        strDatosAEnviar = strDatosAEnviar & "#x-meta-default-filename:" & arrServicios(indiceElemento).nbServicio
        strDatosAEnviar = strDatosAEnviar & "#x-meta-feed-parameters:"
        strDatosAEnviar = strDatosAEnviar & "{"

        ' Unlike EnviarAEvtetia, this JSON has no callback_module, and FG and FN are trimmed.
        strDatosAEnviar = strDatosAEnviar & """v_feed_type"":""" & Trim(arrServicios(indiceElemento).SiglasServicio) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_year_comp_id"":""" & Trim(arrServicios(indiceElemento).idCompe) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_sport_id"":""" & Trim(CStr(arrServicios(indiceElemento).idDep)) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_comp_id"":""" & Trim(CStr(arrServicios(indiceElemento).idCompeUnico)) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_season_id"":""" & Trim(CStr(arrServicios(indiceElemento).idTemp)) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_fg"":""" & Trim(arrServicios(indiceElemento).FG) & """"
        strDatosAEnviar = strDatosAEnviar & ",""v_fn"":""" & Trim(arrServicios(indiceElemento).FN) & """"

        strDatosAEnviar = strDatosAEnviar & "}"


        ' The MIME type and encoding are fixed and are added after the JSON object, which ends the
        ' feed-parameters pair.
        strDatosAEnviar = strDatosAEnviar & "#x-meta-mime-type:text/xml"
        strDatosAEnviar = strDatosAEnviar & "#x-meta-encoding:UTF8"

        Return strDatosAEnviar

    End Function

End Module
