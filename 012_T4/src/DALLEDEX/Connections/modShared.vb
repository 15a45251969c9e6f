Namespace DALLEDEX.Connections
  ''' <summary>
  ''' A single instance made when the module initialises, whose groups all connections share.
  ''' </summary>
  Friend Module modShared

    ' File transfer shared resource available to all connections
    Public goThread As ConnectionThread = New ConnectionThread

  End Module

End Namespace
