' Discovers plug-in classes by scanning a folder's DLLs for public, non-abstract types that
' implement a named interface, and creates instances of them by reflection. FindPlugIns loads each
' assembly and hands it to ExamineAssembly, which records the assembly path and class name of
' every match. CreateInstance later reloads that path and builds the class. GetTorriTraPlugin
' chains both steps to pick the plug-in whose ComponentID matches. Load and creation failures are
' logged and skipped rather than thrown.
Imports System.IO
Imports System.Reflection
Imports System.Collections
Imports System.Web
Imports TorriTra.IXNOTRO.Interfaces

Public NotInheritable Class PlugInLoader
    
    Public Shared Function FindPlugIns(ByVal strPath As String, ByVal strInterface As String) As AvailablePlugIn()
        Dim arl As New ArrayList

        Dim astrDLLs As String
        Dim objDLL As Assembly
        
        ' Only the given folder is searched, not its subfolders; a DLL that fails to load or
        ' reflect is logged and skipped, so one bad file does not stop the scan.
        For Each astrDLLs In Directory.GetFileSystemEntries(strPath, "*.dll")
            Try
                If Not HttpContext.Current Is Nothing Then HttpContext.Current.Trace.Write("Examining Plugin: " & astrDLLs)
                objDLL = Assembly.LoadFrom(astrDLLs)
                If objDLL Is Nothing Then Throw New ArgumentException("Could not load assembly for examination: " & astrDLLs)
                ExamineAssembly(objDLL, strInterface, arl)
            Catch ex As ReflectionTypeLoadException
                EventLog.LogEvent(ex)
                For Each i As Exception In ex.LoaderExceptions
                    EventLog.LogEvent(i)
                Next
            Catch ex As Exception
                EventLog.LogEvent(ex)
            End Try
        Next

        Dim plugIns(arl.Count - 1) As AvailablePlugIn
        ' Callers get Nothing, not an empty array, when no plug-in was found.
        If arl.Count <> 0 Then
            arl.CopyTo(plugIns)
            Return plugIns
        Else
            Return Nothing
        End If
    End Function


    Private Shared Sub ExamineAssembly(ByVal objDLL As Assembly, ByVal strInterface As String, ByVal plugIns As ArrayList)

        Dim objInterface As Type
        Dim objClass As Type
        Dim plug As AvailablePlugIn
        For Each objClass In objDLL.GetTypes()

            If objClass.IsPublic Then
                If (objClass.Attributes And TypeAttributes.Abstract) <> TypeAttributes.Abstract Then
                    ' The True argument makes the interface name match ignore case.
                    objInterface = objClass.GetInterface(strInterface, True)
                    If Not (objInterface Is Nothing) Then
                        Dim tmpPlugIn As New AvailablePlugIn
                        plug = tmpPlugIn
                        plug.AssemblyPath = objDLL.Location
                        plug.ClassName = objClass.FullName
                        plugIns.Add(plug)
                    End If
                End If
            End If

        Next
    End Sub

    Public Shared Function CreateInstance(ByVal plugIn As AvailablePlugIn) As Object

        Dim instance As Object
        Try
            Dim objDLL As Assembly = Assembly.LoadFrom(plugIn.AssemblyPath)

            ' This yields Nothing if the class name is not found; a constructor failure lands in
            ' the general handler below and also returns Nothing.
            instance = objDLL.CreateInstance(plugIn.ClassName)

        Catch ex As ReflectionTypeLoadException
            EventLog.LogEvent(ex)
            For i As Integer = 0 To ex.LoaderExceptions.Length - 1
                EventLog.LogEvent(ex.LoaderExceptions(i))
            Next
        Catch ex As Exception
            EventLog.LogEvent(ex)
            Return Nothing
        End Try

        Return instance
    End Function


	Public Shared Function GetTorriTraPlugin(ByVal searchPath As String, ByVal componentID As String) As TorriTraPlugin

		Dim result As TorriTraPlugin = Nothing
		Dim detectedPlugIns As AvailablePlugIn()
		' Find plug-ins that implement the integration point interface
		detectedPlugIns = FindPlugIns(searchPath, "TorriTra.IXNOTRO.Interfaces.ITorriTraPlugin")

		' Create instances and verify ComponentID
		Dim bvsPlugin As TorriTraPlugin
		If (Not detectedPlugIns Is Nothing) Then
			Dim i As Integer = 0
			For i = 0 To detectedPlugIns.Length - 1
                ' An object that is not a TorriTraPlugin is skipped.
                bvsPlugin = TryCast(PlugInLoader.CreateInstance(detectedPlugIns(i)), TorriTraPlugin)
				If (Not bvsPlugin Is Nothing) Then
					' Every candidate is created and checked even after a match, so if several
					' share the ComponentID, the last one found wins; AssemblyFileName gets the
					' file name without its folder.
					If bvsPlugin.ComponentID = componentID Then
                        bvsPlugin.AssemblyFileName = Path.GetFileName(detectedPlugIns(i).AssemblyPath)
						result = bvsPlugin
					End If
				End If
				bvsPlugin = Nothing
			Next
		End If
		Return result

	End Function
	
End Class
