''' <summary>
''' Holds an assembly path and a class name as plain, unchecked strings.
''' </summary>
Public Structure AvailablePlugIn
    Dim AssemblyPath As String
    Dim ClassName As String
End Structure
