Imports System.IO

''' <summary>
''' Settings of this workstation, kept as JSON in WorkstationSettings.json under the machine storage
''' folder; every setting has its default while the file is absent.
''' </summary>
Public Module LocalSettings
    Public Class WorkstationSettings
        ''' <summary>Full path of the program that edits images.</summary>
        Public Property ImageEditingProgram As String = ""
    End Class

    Public Function GetWorkstationSettings() As WorkstationSettings
        Dim fn = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.MachineStorage, "WorkstationSettings.json")
        If Not File.Exists(fn) Then Return New WorkstationSettings
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of WorkstationSettings)(File.ReadAllText(fn))
    End Function
End Module
