Module Mdl_Xml_POB

    Public Function POB_Preparar(ByRef sMensaje As String) As Short
        sMensaje = "POB"
        Return -2001
    End Function

End Module
