' Wraps NLog behind a static helper that callers use through their own LogLevel enum, mapped to
' NLog levels by GetLogLevel. The shared Logger property builds the logger lazily on first use,
' from a configuration file looked up next to this assembly by GetConfigFile. If that fails, it
' falls back to the default LogManager logger. It also reads the NLog version once, which decides
' the argument order of the exception overload. Errors raised while logging are swallowed, so
' logging never throws to the caller.
Imports System.IO
Imports NLog
Imports NLog.Config

Public Class LogHelper

    Public Enum LogLevel
        Off
        Trace
        Debug
        Info
        Warn
        [Error]
        Fatal
    End Enum
    Private Shared _versionNlog As Version = Nothing
    Private Shared _log As NLog.Logger = Nothing
    Private Shared ReadOnly Property Logger As NLog.Logger
        Get
            If _versionNlog Is Nothing Then
                Try
                    ' If the attribute is missing or its text does not parse as a Version, the
                    ' error is swallowed and the field stays Nothing. The read is then retried on
                    ' every access.
                    _versionNlog = New Version((CType(GetType(NLog.LogManager).Assembly.GetCustomAttributes(GetType(System.Reflection.AssemblyInformationalVersionAttribute), False).FirstOrDefault(), System.Reflection.AssemblyInformationalVersionAttribute)).InformationalVersion)
                Catch
                End Try
            End If

            If _log Is Nothing Then
                Try
                    ' Any failure here, including an empty path from GetConfigFile, falls through
                    ' to the default logger below.
                    Dim logConfig As LoggingConfiguration = New XmlLoggingConfiguration(GetConfigFile())
                    Dim factory As LogFactory = New LogFactory(logConfig)
                    _log = factory.GetCurrentClassLogger()
                Catch ex As Exception
                    _log = LogManager.GetCurrentClassLogger()
                End Try
            End If
            Return _log
        End Get
    End Property

    Public Shared Sub Init()
        ' Layouts that refer to the Product variable see the product name only after Init has run.
        Logger.Factory.Configuration.Variables("Product") = My.Application.Info.ProductName
    End Sub

    Private Shared Function GetConfigFile() As String
        Dim assemblyFullName As String = New Uri(Reflection.Assembly.GetAssembly(GetType(LogHelper)).CodeBase).LocalPath
        Dim assemblyPath As String = Path.GetDirectoryName(assemblyFullName)
        Dim nlogEmbededConfiguration As String = assemblyFullName & ".config"

        ' A .config file is taken first only if it defines named targets; one without targets is
        ' used only as the last choice. For example, with MyTool.dll.config holding no targets and
        ' MyTool.dll.nlog present, the .nlog file wins.
        If File.Exists(nlogEmbededConfiguration) _
            AndAlso New XmlLoggingConfiguration(nlogEmbededConfiguration).ConfiguredNamedTargets.Count > 0 Then ' embeded config available
            Return nlogEmbededConfiguration

        ElseIf File.Exists(assemblyFullName & ".nlog") Then ' use plugin name
            Return assemblyFullName & ".nlog"

        ElseIf File.Exists(Path.Combine(assemblyPath, "NLog.config")) Then ' old default name
            Return Path.Combine(assemblyPath, "NLog.config")

        ElseIf File.Exists(Path.Combine(assemblyPath, "NLog.dll.nlog")) Then ' quik fix
            Return Path.Combine(assemblyPath, "NLog.dll.nlog")

        ElseIf File.Exists(nlogEmbededConfiguration) Then
            Return nlogEmbededConfiguration
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Sub Log(level As LogLevel, message As String)
        Dim l As NLog.LogLevel = GetLogLevel(level)
        Try
            Logger.Log(l, message)
        Catch
            ' Hier besser keinen Logger aufrufen, um Rekursion zu vermeiden.
        End Try
    End Sub

    Public Shared Sub Log(level As LogLevel, message As String, exception As Exception)
        Dim l As NLog.LogLevel = GetLogLevel(level)
        Try
            ' An unknown version counts as new, so the exception-first overload is used. Only
            ' versions below 4.3.11 get the message-first order.
            If _versionNlog Is Nothing OrElse _versionNlog.CompareTo(New Version("4.3.11")) >= 0 Then ' LogEventInfo only available since NLOG 4.3.12 - 18.10.2016
                Logger.Log(l, exception, message)
            Else
                Logger.Log(l, message, exception)
            End If
        Catch
            ' Hier besser keinen Logger aufrufen, um Rekursion zu vermeiden.
        End Try
    End Sub

    Private Shared Function GetLogLevel(level As LogLevel) As NLog.LogLevel
        ' Off stays the result for any value not matched below.
        Dim l As NLog.LogLevel = NLog.LogLevel.Off
        Select Case level
            Case LogLevel.Off
                l = NLog.LogLevel.Off
            Case LogLevel.Trace
                l = NLog.LogLevel.Trace
            Case LogLevel.Debug
                l = NLog.LogLevel.Debug
            Case LogLevel.Info
                l = NLog.LogLevel.[Info]
            Case LogLevel.Warn
                l = NLog.LogLevel.Warn
            Case LogLevel.[Error]
                l = NLog.LogLevel.[Error]
            Case LogLevel.Fatal
                l = NLog.LogLevel.Fatal
        End Select

        Return l
    End Function
End Class
