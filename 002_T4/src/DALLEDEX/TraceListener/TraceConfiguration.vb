' Builds trace-listener settings either from the attributes of an XML node or from a
' comma-separated string, with every field starting from its declared default. Each constructor
' wraps its parsing in a Try block, so the first failure leaves the remaining fields at their
' defaults. Both constructors end by calling GetPathOverride, which lets the application's
' DataPath setting replace the trace Path.
Imports System.Configuration
Imports System.Xml

Namespace DALLEDEX.TraceListener
  Public Class TraceConfiguration
    Public ReadOnly Saving As Boolean = False
    Public ReadOnly Streaming As Boolean = False
    Public ReadOnly HostAddress As String = ""
    Public ReadOnly Timer As Integer = 30000
    Public ReadOnly Path As String = ""
    Public ReadOnly MaxFileSize As Long = 5 * 1000 * 1000
    Public ReadOnly Timing As Boolean = False
    Public KeepDays As Integer = 7
    Public ReadOnly MinFreeDiskSpace As Integer = 100
    Public Instance As String = ""

    Friend Sub New(ByVal poNode As XmlNode)
      Try
        Me.Saving = GetAttribute(poNode, "Saving", "False")
        Me.Streaming = GetAttribute(poNode, "Streaming", "False")
        Me.HostAddress = GetAttribute(poNode, "HostAddress", "")
        Dim iTimer As Integer
        If Integer.TryParse(GetAttribute(poNode, "Timer", "30000"), iTimer) Then Me.Timer = iTimer
        Me.Path = GetAttribute(poNode, "Path", "")
        Dim lMaxFileSize As Long
        ' The attribute is given in millions of bytes: "5" gives 5,000,000. A non-numeric value
        ' keeps the default.
        If Long.TryParse(GetAttribute(poNode, "MaxFileSize", "5"), lMaxFileSize) Then Me.MaxFileSize = (lMaxFileSize * 1000 * 1000)
        Me.Timing = GetAttribute(poNode, "Timing", "False")
        ' Convert.ToInt32 throws on non-numeric text, which skips MinFreeDiskSpace and leaves it
        ' at 100.
        Me.KeepDays = Convert.ToInt32(GetAttribute(poNode, "KeepDays", "7"))
        Me.MinFreeDiskSpace = Convert.ToInt32(GetAttribute(poNode, "MinFreeDiskSpace", "100"))
      Catch ex As Exception
      End Try
      Path = GetPathOverride()
    End Sub

    Friend Sub New(ByVal psInitData As String)
      Try
        Saving = True
        Me.Streaming = False
        Me.HostAddress = ""

        ' The expected form is path, size, then an optional TIMING item: "C:\Logs, 10, Timing"
        ' gives Path C:\Logs, MaxFileSize 10,000,000 and Timing True.
        Dim args() As String = Split(psInitData, ",")
        Me.Path = Trim(args(0))
        ' With no valid numeric second item, MaxFileSize keeps its default.
        Dim lSize As Long
        If args.Length > 1 AndAlso Long.TryParse(args(1), lSize) Then Me.MaxFileSize = (lSize * 1000 * 1000)

        Me.Timing = False
        ' TIMING is matched case-insensitively in any position.
        For Each sArg As String In args
          If UCase(Trim(sArg)) = "TIMING" Then
            Me.Timing = True
            Exit For
          End If
        Next
      Catch ex As Exception
      End Try
      Path = GetPathOverride()
    End Sub

    Private Function GetPathOverride() As String
      ' Starts from the current Path, so that value is kept when no override is set or reading the
      ' settings fails.
      Dim sPath As String = Path
      Try
        Dim sOverride As String = ConfigurationManager.AppSettings("DataPath")
        If sOverride <> "" Then
          sOverride = sOverride.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
          sOverride = sOverride.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
          Dim sType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
          sOverride = sOverride.Replace("%ServerType%", sType)
          ' For example, DataPath "%LocalApplicationData%\App\%ServerType%" with ServerType "Web"
          ' becomes the local application data folder followed by \App\Web\Trace\.
          sPath = sOverride.TrimEnd("\"c) & "\Trace\"
        End If
      Catch ex As Exception
      End Try
      Return sPath
    End Function

  End Class
End Namespace
