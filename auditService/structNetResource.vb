''' <summary>
''' Holds four integer codes and four strings describing one network resource.
''' </summary>
Friend Structure structNetResource
	Public iScope As Integer
	Public iType As Integer
	Public iDisplayType As Integer
	Public iUsage As Integer
	Public sLocalName As String
	Public sRemoteName As String
	Public sComment As String
	Public sProvider As String
End Structure
