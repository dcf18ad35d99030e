' DeviceProfileStore keeps the device profiles in a JSON file; these use a file in a temporary
' folder instead of the one beside the program.
Imports _485_BurningTool
Imports Newtonsoft.Json.Linq

Module DeviceProfileTests
    ''' <summary>
    ''' Each call makes a new folder named by a GUID, so no DeviceProfiles.json, .bak or .tmp from
    ''' another run is there.
    ''' </summary>
    Private Function TemporaryFile() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "485profiles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, "DeviceProfiles.json")
    End Function

    ''' <summary>
    ''' Load on the missing path must write the file with the one type-26 profile before the round
    ''' trip begins.
    ''' </summary>
    Sub SeedsAndRoundTrips()
        Dim file = TemporaryFile()
        Dim seeded = DeviceProfileStore.Load(file)
        Check(IO.File.Exists(file), "a missing file is not created")
        Check(seeded.Profiles.Count = 1 AndAlso seeded.Profiles(0).DeviceType = 26, "the default profile is not seeded")

        ' 1024 Mod 256 = 0, so this profile passes Validate.
        seeded.Profiles.Add(New DeviceProfile With {.DeviceType = 7, .Name = "Panel", .DataLength = 256, .BlockLength = 1024})
        ' Note is not a DeviceProfile property, so it goes into Extra and is written as a plain
        ' property of that profile's JSON object; reading the file back puts it into Extra again.
        seeded.Profiles(0).Extra("Note") = New JValue("kept")
        DeviceProfileStore.Save(seeded, file)
        ' The seeding Load already wrote the file, so this Save finds an existing file and copies
        ' it to .bak.
        Check(IO.File.Exists(file & ".bak"), "the previous file is not kept as .bak")

        Dim loaded = DeviceProfileStore.Load(file)
        Check(loaded.Profiles.Count = 2, "a saved profile is lost")
        Dim panel = loaded.Profiles.Single(Function(p) p.DeviceType = 7)
        Check(panel.Name = "Panel" AndAlso panel.DataLength = 256 AndAlso panel.BlockLength = 1024, "a saved profile changed")
        ' Profiles(0) is still type 26 because the list keeps its order through the JSON array.
        Check(CStr(loaded.Profiles(0).Extra("Note")) = "kept", "an unknown property is dropped")
    End Sub

    Sub RefusesInvalidDocuments()
        Dim duplicate As New DeviceProfileDocument()
        duplicate.Profiles.Add(New DeviceProfile With {.DeviceType = 3, .DataLength = 128, .BlockLength = 512})
        duplicate.Profiles.Add(New DeviceProfile With {.DeviceType = 3, .DataLength = 128, .BlockLength = 512})
        Check(Throws(Sub() DeviceProfileStore.Validate(duplicate)), "a repeated device type is accepted")

        Dim uneven As New DeviceProfileDocument()
        ' 1000 Mod 300 = 100, not 0, so Validate throws before Save writes even the .tmp file.
        uneven.Profiles.Add(New DeviceProfile With {.DeviceType = 3, .DataLength = 300, .BlockLength = 1000})
        Dim file = TemporaryFile()
        Check(Throws(Sub() DeviceProfileStore.Save(uneven, file)), "a block that is no whole number of packets is saved")
        Check(Not IO.File.Exists(file), "a refused document was written")

        ' Deserializing this text throws inside Load before any Save, so the content must stay as
        ' written.
        IO.File.WriteAllText(file, "{ not json")
        Check(Throws(Sub() DeviceProfileStore.Load(file)), "an unreadable file loads")
        Check(IO.File.ReadAllText(file) = "{ not json", "an unreadable file was overwritten")
    End Sub

    ''' <summary>
    ''' Any exception counts, so this does not tell InvalidDataException from other failures.
    ''' </summary>
    Private Function Throws(action As Action) As Boolean
        Try
            action()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
End Module
