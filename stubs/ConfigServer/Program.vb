Imports System.Configuration
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
'********************************************************************
'   STAND-IN for the configuration server that the web services reach with
'   .NET Remoting at tcp://<ConfigServer>:<ConfigPort>/<ConfigObject>.
'   Publishes one iAService.IConfig on a TcpChannel; its tables come from
'   the data file named by ConfigData, browser lists live in memory.
'********************************************************************
Module Program
    Sub Main()
        With ConfigurationManager.AppSettings()
            Dim sinkProvider As New BinaryServerFormatterSinkProvider
            sinkProvider.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full
            ChannelServices.RegisterChannel(New TcpChannel(New Hashtable From {{"port", CInt(.Get("ConfigPort"))}}, Nothing, sinkProvider), False)
            RemotingServices.Marshal(New ConfigStore(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, .Get("ConfigData"))), .Get("ConfigObject"))
            Console.WriteLine("config server listening on tcp port {0}, object {1}", .Get("ConfigPort"), .Get("ConfigObject"))
        End With
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
