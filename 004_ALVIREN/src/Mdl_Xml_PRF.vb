' Branches on the sport id in shared global competition data and returns a short status code,
' leaving sMensaje unchanged.
Imports System.Data.OleDb
Module Mdl_Xml_PRF

    Public Function PRF_Preparar(ByRef sMensaje As String) As Short
        Dim iReturn As Short
        iReturn = 0
        Select Case (Variables_Globales.Datos_Compe.idDeporte)

            Case Variables_Globales.Ex_Tag.Piratas
            Case Variables_Globales.Ex_Tag.Fight


        End Select

        ' No case assigns iReturn, so every sport returns zero.
        Return iReturn
    End Function



End Module
