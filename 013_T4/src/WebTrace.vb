' Forwards every static call, with the same arguments, to System.Diagnostics.Trace. Trace's
' methods are conditional on the TRACE symbol, and that symbol is checked when this class is
' compiled, not when callers are compiled. As a result, callers get output whenever this project
' defines TRACE and a listener is configured. Indentation level and listeners are the global Trace
' state, so they are shared with any other code that uses Trace directly.
#Region " References "
Imports System
Imports System.Diagnostics
Imports Microsoft.VisualBasic
#End Region

Public Class WebTrace

	''' <summary>
	''' Raises the global indent level that every listener applies; pair each call with Unindent, or
	''' all later output stays shifted.
	''' </summary>
	Public Shared Sub Indent()
		Trace.Indent()
	End Sub 'Indent 

	Public Shared Sub Unindent()
		Trace.Unindent()
	End Sub 'Unindent 

	Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal message As String)
		Trace.WriteIf(condition, message)
	End Sub 'WriteIf 

	Public Shared Sub Write(ByVal message As String)
		Trace.Write(message)
	End Sub 'Write 

	Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal message As String)
		Trace.WriteLineIf(condition, message)
	End Sub 'WriteLineIf 

	Public Shared Sub WriteLine(ByVal message As String)
		Trace.WriteLine(message)
	End Sub 'WriteLine 

	Public Shared Sub Flush()
		Trace.Flush()
	End Sub 'Flush 


	''' <summary>
	''' Overloads that take a category write it before the message, as "category: message", through
	''' Trace's own formatting.
	''' </summary>
	Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal message As String, ByVal category As String)
		Trace.WriteIf(condition, message, category)
	End Sub 'WriteIf 

	Public Shared Sub Write(ByVal message As String, ByVal category As String)
		Trace.Write(message, category)
	End Sub 'Write 


	''' <summary>
	''' Object overloads write o.ToString(), so the text comes from the object's own ToString.
	''' </summary>
	Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal o As Object)
		Trace.WriteIf(condition, o)
	End Sub 'WriteIf 

	Public Shared Sub Write(ByVal o As Object)
		Trace.Write(o)
	End Sub 'Write 

	Public Shared Sub WriteIf(ByVal condition As Boolean, ByVal o As Object, ByVal category As String)
		Trace.WriteIf(condition, o, category)
	End Sub 'WriteIf 

	Public Shared Sub Write(ByVal o As Object, ByVal category As String)
		Trace.Write(o, category)
	End Sub 'Write 


	Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal message As String, ByVal category As String)
		Trace.WriteLineIf(condition, message, category)
	End Sub 'WriteLineIf 

	Public Shared Sub WriteLine(ByVal message As String, ByVal category As String)
		Trace.WriteLine(message, category)
	End Sub 'WriteLine 


	Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal o As Object)
		Trace.WriteLineIf(condition, o)
	End Sub 'WriteLineIf 

	Public Shared Sub WriteLine(ByVal o As Object)
		Trace.WriteLine(o)
	End Sub 'WriteLine 

	Public Shared Sub WriteLineIf(ByVal condition As Boolean, ByVal o As Object, ByVal category As String)
		Trace.WriteLineIf(condition, o, category)
	End Sub 'WriteLineIf 

	Public Shared Sub WriteLine(ByVal o As Object, ByVal category As String)
		Trace.WriteLine(o, category)
	End Sub 'WriteLine 


	''' <summary>
	''' Calls Trace.Fail, which each listener reports as a failure; under the default listener this
	''' may show an assertion dialog.
	''' </summary>
	Public Shared Sub Fail(ByVal message As String)
		Trace.Fail(message)
	End Sub 'Fail 

	Public Shared Sub Fail(ByVal message As String, ByVal detailMessage As String)
		Trace.Fail(message, detailMessage)
	End Sub 'Fail 

End Class
