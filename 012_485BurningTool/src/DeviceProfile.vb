' The communication profile of one device type, the document that lists them, and the store that
' keeps that document as a JSON file beside the program. Extra holds any JSON property the profile
' does not model, so a file written by a newer tool keeps it through a load and a save. Load
' seeds one default profile only when the file is absent; Save writes a temporary file and
' replaces the old one, leaving the previous copy as .bak.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class DeviceProfile
    Public Property DeviceType As Integer
    Public Property Name As String = ""
    Public Property Protocol As String = "PELRETIA_Bootloader"
    Public Property DataLength As Integer
    Public Property BlockLength As Integer
    <JsonExtensionData>
    Public Property Extra As Dictionary(Of String, JToken) = New Dictionary(Of String, JToken)()
End Class

Public Class DeviceProfileDocument
    Public Property Profiles As List(Of DeviceProfile) = New List(Of DeviceProfile)()
End Class

Public Class DeviceProfileStore
    Public Shared ReadOnly FilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeviceProfiles.json")

    ''' <summary>
    ''' A path of Nothing reads FilePath. A missing file is created with the RCU default (type 26,
    ''' 1024-byte packets in 4096-byte blocks); a file that cannot be read or parsed throws, so it is
    ''' never overwritten by a default.
    ''' </summary>
    Public Shared Function Load(path As String) As DeviceProfileDocument
        If path Is Nothing Then path = FilePath
        If Not File.Exists(path) Then
            Dim created As New DeviceProfileDocument()
            created.Profiles.Add(New DeviceProfile With {.DeviceType = 26, .Name = "RCU", .DataLength = 1024, .BlockLength = 4096})
            Save(created, path)
            Return created
        End If
        Dim document = JsonConvert.DeserializeObject(Of DeviceProfileDocument)(File.ReadAllText(path))
        If document Is Nothing Then Throw New InvalidDataException("配置文件为空：" & path)
        Validate(document)
        Return document
    End Function

    Public Shared Sub Save(document As DeviceProfileDocument, path As String)
        If path Is Nothing Then path = FilePath
        Validate(document)
        Dim temporary = path & ".tmp"
        File.WriteAllText(temporary, JsonConvert.SerializeObject(document, Formatting.Indented))
        If File.Exists(path) Then
            File.Copy(path, path & ".bak", True)
            File.Delete(path)
        End If
        File.Move(temporary, path)
    End Sub

    ''' <summary>
    ''' Each device type may stand once; a block must hold a whole number of data packets.
    ''' </summary>
    Public Shared Sub Validate(document As DeviceProfileDocument)
        Dim seen As New HashSet(Of Integer)()
        For Each profile In document.Profiles
            If Not seen.Add(profile.DeviceType) Then
                Throw New InvalidDataException($"设备类型 {profile.DeviceType} 重复配置。")
            End If
            If profile.DataLength <= 0 OrElse profile.BlockLength <= 0 OrElse profile.BlockLength Mod profile.DataLength <> 0 Then
                Throw New InvalidDataException($"设备类型 {profile.DeviceType} 的数据长度 {profile.DataLength} 与块长度 {profile.BlockLength} 不匹配。")
            End If
        Next
    End Sub
End Class
