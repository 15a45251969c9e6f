''' <summary>
''' Wraps one TraceSwitch so callers write to System.Diagnostics.Trace only when the configured
''' level allows it, and pairs each level with a category string. Each write method checks the
''' matching level property first, and the format overloads build the text only after that check
''' passes. The class and its nested Category have only shared members and private constructors, so
''' they are never instantiated.
''' </summary>
Friend Class Tracing

  'Reference main switch object
  Private Shared ReadOnly Switch1 As New TraceSwitch("TraceLevelSwitch", "Trace Data")

  'Trace with error flag
  Public Shared Sub ErrorTrace(ByVal message As String)
    If (TraceError) Then
      ' System.Diagnostics.Trace is written in full because inside this class the bare name Trace
      ' resolves to the shared Trace methods below.
      System.Diagnostics.Trace.WriteLine(message, Category.Error)
    End If
  End Sub

  'Trace with formatting and error flag
  Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args As Object())
    If (TraceError) Then
      ' String.Format runs only after the level check, so disabled tracing skips the formatting
      ' cost; a format whose placeholders exceed args throws FormatException.
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error)
    End If
  End Sub

  'Trace with warning flag
  Public Shared Sub WarnTrace(ByVal message As String)
    If (TraceWarning) Then
      System.Diagnostics.Trace.WriteLine(message, Category.Warning)
    End If
  End Sub

  'Trace with formatting and warning flag
  Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args As Object())
    If (TraceWarning) Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning)
    End If
  End Sub

  'Trace with info flag
  Public Shared Sub InfoTrace(ByVal message As String)
    If (TraceInfo) Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  'Trace with formatting and info flag
  Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args As Object())
    If (TraceInfo) Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub

  'Trace with verbose flag
  Public Shared Sub Trace(ByVal message As String)
    ' Verbose output uses the same "API" category as InfoTrace, so only the switch level separates
    ' the two.
    If (TraceVerbose) Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub
  Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args As Object())
    If (TraceVerbose) Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub

  'Propagate error level to client code
  Public Shared ReadOnly Property TraceError() As Boolean
    Get
      ' TraceSwitch levels are cumulative: at level Warning, TraceError and TraceWarning are True
      ' while TraceInfo and TraceVerbose are False.
      Return Switch1.TraceError
    End Get
  End Property
  Public Shared ReadOnly Property TraceWarning() As Boolean
    Get
      Return Switch1.TraceWarning
    End Get
  End Property
  Public Shared ReadOnly Property TraceInfo() As Boolean
    Get
      Return Switch1.TraceInfo
    End Get
  End Property
  Public Shared ReadOnly Property TraceVerbose() As Boolean
    Get
      Return Switch1.TraceVerbose
    End Get
  End Property

  'Trace category constants
  Public Class Category
    Public Shared ReadOnly [Error] As String = "Error"
    Public Shared ReadOnly Warning As String = "Warning"
    ''' <summary>
    ''' The text written for Component is "API", not the word Component.
    ''' </summary>
    Public Shared ReadOnly Component As String = "API"
    Public Shared ReadOnly Timing As String = "Timing"
    Public Shared ReadOnly Validation As String = "Validation"
    Private Sub New()
    End Sub
  End Class

  'Only static members so disallow construction
  Private Sub New()
  End Sub

End Class
