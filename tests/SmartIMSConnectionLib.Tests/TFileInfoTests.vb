Imports RemObjects.SDK
Imports SmartIMSConnectionLib.SmartIMSLibrary

Public Class TFileInfoTests

    <Fact>
    Public Sub WrittenAndReadBackThroughItsActivator()
        Dim stream As New MemoryStream
        Dim original As New TFileInfo With {.FileName = "Update01.sql", .Size = 1234, .TypeName = "Script"}
        Dim changed As New List(Of String)
        ' The handler records every property name raised after this point.
        AddHandler original.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        original.Size = 4321
        ' FileName, Size and TypeName were set in the initializer before the handler was attached,
        ' so only the later Size change is recorded.
        Assert.Equal({"Size"}, changed)

        Dim writer As New Serializer(stream)
        writer.WriteComplex("File", original)
        ' Writing Nothing must read back as Nothing, not as an empty TFileInfo.
        writer.WriteComplex("None", Nothing)
        ' The stream is rewound so that a new Serializer reads from the first value written.
        stream.Position = 0
        Dim reader As New Serializer(stream)
        Dim copy = CType(reader.ReadComplex("File", GetType(TFileInfo)), TFileInfo)

        Assert.Equal({"Update01.sql", "4321", "Script"}, {copy.FileName, copy.Size.ToString, copy.TypeName})
        Assert.Null(reader.ReadComplex("None", GetType(TFileInfo)))
    End Sub

End Class
