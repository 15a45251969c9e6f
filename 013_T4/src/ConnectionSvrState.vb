''' <summary>
''' Implicit values: Unknown 0, AllDown 1, SomeOK 2, AllOK 3, Web 4.
''' </summary>
Public Enum ConnectionSvrState
 Unknown
 AllDown				 ' is down on all machines
 SomeOK				  ' is running on at least one machine, but not all machines are running
 AllOK					' all machines report good status
 Web
End Enum
