' PRF_Preparar always returns 0, and it picks a branch from the sport id stored in Datos_Compe.
Imports System.Xml.XPath

Module Mdl_Xml_PRF

    Public Function PRF_Preparar(ByRef sMensaje As String) As Int16

        PRF_Preparar = 0

        Select Case Datos_Compe.idDeporte

            ' Pelota and Paleta share this branch, and every other sport falls to Case Else.
            Case APG_Enumerados.Disciplinas.eType.Pelota,
                 APG_Enumerados.Disciplinas.eType.Paleta
         
            Case Else


        End Select
    End Function

End Module
