Imports CommonUtilities
Imports CVPS_WCF

''' <summary>Stands in for IIS: hosts SyncService with BasicHttpBinding at the address of setting ServiceUri
''' (http://127.0.0.1:port/SyncService.svc) until the process is stopped.</summary>
Public Module Program
    Private m_log As LogHandler = New LogHandler("CVPS_Host")

    ''' <summary>The binding of the service and its clients, with room for large DataSetXML messages.</summary>
    Public Function CreateBinding() As BasicHttpBinding
        Return New BasicHttpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue, .ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max}
    End Function

    Public Function StartHost(ByVal ServiceUri As String) As ServiceHost
        Dim host As New ServiceHost(GetType(SyncService), New Uri(ServiceUri))
        host.AddServiceEndpoint(GetType(ISyncService), CreateBinding(), "")
        host.Open()
        m_log.Info(String.Format("SyncService listening at {0}", ServiceUri))
        Return host
    End Function

    Public Sub Main()
        StartHost(ConfigurationManager.AppSettings("ServiceUri"))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
