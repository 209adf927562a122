Imports System.Xml

''' <summary>
''' Lectura de C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml comun a todos los programas.
''' </summary>
Public Module Mdl_Configuracion

    Public Const FICHERO_CONFIGURACION As String = "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"

    ''' <summary>
    ''' Modo de trabajo del nodo Configuracion/MODOTRABAJO @VALOR: 1 local, 2 servidor. Sin
    ''' fichero o sin nodo, 1.
    ''' </summary>
    Public Function Leer_ModoTrabajo_XML() As Short
        Try
            Dim XMLConfig As New XmlDocument
            XMLConfig.Load(RutaLocal(FICHERO_CONFIGURACION))
            Return CShort(XMLConfig.SelectSingleNode("Configuracion/MODOTRABAJO/@VALOR").Value)
        Catch ex As Exception
            Return 1
        End Try
    End Function

End Module
