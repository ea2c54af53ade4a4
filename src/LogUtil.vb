''' <summary>
''' Writes one message to a log4net logger named after AppName, rerunning XML configuration on every
''' call and picking Error, Info or Warn from the entry type; only Error lines get the long time
''' prefix, and any other entry type logs nothing.
''' </summary>
Public Class LogUtil
    Public Shared Sub WriteToLog(ByVal AppName As String, ByVal Message As String, ByVal logType As System.Diagnostics.EventLogEntryType)

        Dim log As log4net.ILog = log4net.LogManager.GetLogger(AppName)
        log4net.Config.XmlConfigurator.Configure()
        Select Case logType
            Case EventLogEntryType.Error
                log.Error(Now.ToLongTimeString() & " " & AppName & ", " & Message)


            Case EventLogEntryType.Information
                log.Info(AppName & ", " & Message)
            Case EventLogEntryType.Warning
                log.Warn(AppName & ", " & Message)


        End Select
        log = Nothing

    End Sub
  
End Class
