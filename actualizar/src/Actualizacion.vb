' Lo que frmUpdate usa: la solicitud que deja la aplicación principal, el servidor de
' actualizaciones (dirección base en actualizar.exe.config) y la carpeta de descarga.
Module Actualizacion

    Public Structure DatosSolicitud
        Public tipo As String
        Public version As String
    End Structure

    Public Structure InfoActualizacion
        Public product As String
        Public lastversion As String
    End Structure

    Public solicitud As DatosSolicitud
    Public infoUpdate As InfoActualizacion
    Public mainPath As String = ""
    Public datosDescarga As String = ""
    Public servidor As String = ConfigurationManager.AppSettings("servidor")

    ' El paquete se descarga y descomprime junto a actualizar.exe
    Public rutaDescarga As String = Application.StartupPath

    ' Lee StartupFilePath (updateversion.xml) en solicitud
    Public Sub LeerSolicitud()
        Dim datos = LeerXML(StartupFilePath)
        solicitud.tipo = datos("tipo").InnerText
        solicitud.version = datos("version").InnerText
    End Sub

    ' Lee mainPath & datosDescarga del servidor en infoUpdate
    Public Sub LeerXML()
        Dim datos = LeerXML(servidor & mainPath & datosDescarga)
        infoUpdate.product = datos("product").InnerText
        infoUpdate.lastversion = datos("lastversion").InnerText
    End Sub

    Public Function LeerXML(ruta As String) As XmlElement
        Dim xml As New XmlDocument
        xml.Load(ruta)
        Return xml.DocumentElement
    End Function

    ' Verdadero si el servidor responde por mainPath & datosDescarga
    Public Function VerificarConexion() As Boolean
        Try
            Dim peticion = WebRequest.Create(servidor & mainPath & datosDescarga)
            peticion.Method = "HEAD"
            peticion.Timeout = 5000
            peticion.GetResponse().Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub UnZip(zip As String, carpeta As String)
        Using archivo = ZipFile.OpenRead(zip)
            For Each entrada In archivo.Entries
                Dim destino = Path.Combine(carpeta, entrada.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(destino))
                If entrada.Name <> "" Then entrada.ExtractToFile(destino, True)
            Next
        End Using
    End Sub

    Public Sub Eliminar(archivo As String)
        File.Delete(archivo)
    End Sub
End Module
