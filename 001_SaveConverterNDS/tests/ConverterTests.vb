Imports SaveFormatInterface.Interfaces
Imports System.IO
Imports Xunit

Public Class ConverterTests
    ''' <summary>
    ''' Bytes up to LastUsed count up modulo 251 and the rest are FF, so the FF tail marks unused
    ''' space; Save(5, 2) gives 0, 1, 2, FF, FF.
    ''' </summary>
    Private Shared Function Save(Length As Integer, LastUsed As Integer) As Byte()
        Dim data(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            data(i) = If(i <= LastUsed, CByte(i Mod 251), CByte(&HFF))
        Next
        Return data
    End Function

    Private Shared Function Format(Name As String) As SaveFormat
        Return Converter.GetSaveFormatByFriendlyName(Name, "nds")
    End Function

    <Fact>
    Public Sub ConvertDetectsSizeOrResizesToTarget()
        Dim raw As SaveFormat = Format("Raw Format")
        ' With a target size of 0, the expected output is the smallest size that still holds the
        ' last non-FF byte. Byte 299 fits in 0x200, while byte 70000 lies past 0x10000 and needs
        ' 0x20000.
        Assert.Equal(Save(&H200, 299), Converter.Convert(Save(&H80000, 299), raw, Format("R4"), 0))
        Dim big() As Byte = Converter.Convert(Save(&H80000, 70000), raw, raw, 0)
        Assert.Equal(Save(&H20000, 70000), big)
        ' An explicit target size wins over detection: growing to 0x400 pads with FF, and
        ' shrinking to 0x100 keeps only bytes 0 to 255.
        Assert.Equal(Save(&H400, 299), Converter.Convert(Save(&H200, 299), raw, raw, &H400))
        Assert.Equal(Save(&H100, 255), Converter.Convert(Save(&H200, 299), raw, raw, &H100))
    End Sub

    <Fact>
    Public Sub GetSaveFormatsListsBuiltInFormatsByType()
        ' The type is matched regardless of case, since "NdS" finds the 19 built-in formats, while
        ' "gba" yields only Raw Format.
        Dim names As List(Of String) = Converter.GetSaveFormats("NdS").Select(Function(f) f.Name).ToList()
        Assert.Equal(19, names.Count)
        Assert.Equal({"Raw Format", "Acekard R.P.G."}, names.Take(2))
        Assert.Equal("R4", names(6))
        Assert.Equal({"M3i Zero", "DeSmuME", "Action Replay DS Media Edition"}, names.Skip(16))
        Dim other As List(Of SaveFormat) = Converter.GetSaveFormats("gba")
        Assert.Equal("Raw Format", Assert.Single(other).Name)
    End Sub

    <Fact>
    Public Sub GetSaveFormatByFriendlyNameFallsBackToRaw()
        Assert.Equal({&H80000, &H100000}, Format("M3i Zero").FileSize)
        ' Friendly names are matched with case, so "m3i zero" falls back to Raw Format instead of
        ' failing.
        Assert.Equal("Raw Format", Format("m3i zero").Name)
    End Sub

    <Theory>
    <InlineData(&H80000, 3)>
    <InlineData(&H200, 1)>
    Public Sub DeSmuMeAddsAndRemovesFooter(Length As Integer, AddressSize As Integer)
        Dim original() As Byte = Save(Length, Length - 1)
        Dim dsv() As Byte = Converter.Convert(original, Format("R4"), Format("DeSmuME"), 0)
        ' The 122 extra bytes are the footer: 82 bytes of text, six 4-byte words at 82 and a
        ' 16-byte marker at 106.
        Assert.Equal(Length + 122, dsv.Length)
        Assert.Equal(original, dsv.Take(Length))
        Assert.StartsWith("|<--Snip above here", Text.Encoding.ASCII.GetString(dsv, Length, 82))
        Assert.EndsWith("footer:", Text.Encoding.ASCII.GetString(dsv, Length, 82))
        Assert.Equal("|-DESMUME SAVE-|", Text.Encoding.ASCII.GetString(dsv, Length + 106, 16))
        Dim words = Enumerable.Range(0, 6).Select(Function(i) BitConverter.ToInt32(dsv, Length + 82 + i * 4))
        ' The address size is 3 for 0x80000, which is above 0x10000, and 1 for 0x200, which is at
        ' most 0x200.
        Assert.Equal({Length, Length, 0, AddressSize, Length, 0}, words)
        ' Converting back must strip exactly the footer and return the original bytes.
        Assert.Equal(original, Converter.Convert(dsv, Format("DeSmuME"), Format("R4"), 0))
    End Sub

    <Fact>
    Public Sub ActionReplayHeaderHoldsTheOptionTexts()
        Dim original() As Byte = Save(&H200, &H1FF)
        Dim options As New ConversionOption("in.sav", Format("Raw Format"), Format("Action Replay DS Media Edition"), "out.duc", 0,
                                            "A Game Name Over The Limit", "My Save", "Before the last boss")
        options.TargetFormat.ExtendedData = options.ARDSGameName & vbLf & options.ARDSSaveName & vbLf & options.ARDSDescription
        Dim duc() As Byte = Converter.Convert(original, options.SourceFormat, options.TargetFormat, options.TargetSize)
        Dim expected(163) As Byte
        Text.Encoding.ASCII.GetBytes("A Game Name Over The L").CopyTo(expected, 4)
        ' Offsets 27 and 163 hold fixed bytes that ToType writes whatever the texts are.
        expected(27) = &HA1
        Text.Encoding.ASCII.GetBytes("My Save").CopyTo(expected, 32)
        Text.Encoding.ASCII.GetBytes("Before the last boss").CopyTo(expected, 64)
        expected(163) = &HC0
        Assert.Equal(expected, duc.Take(164))
        Assert.Equal(original, Converter.Convert(duc, options.TargetFormat, Format("Raw Format"), 0))

        options.TargetFormat.ExtendedData = Nothing
        ' Without ExtendedData no text is written, so bytes 4 to 103, covering all three fields,
        ' are zero. Byte 27 must be set again after the clear, while 163 lies outside it and keeps
        ' C0.
        Array.Clear(expected, 4, 100)
        expected(27) = &HA1
        Assert.Equal(expected, Converter.Convert(original, options.SourceFormat, options.TargetFormat, 0).Take(164))
    End Sub

    <Fact>
    Public Sub PluginFormatsFollowTheBuiltInOnes()
        Dim previous As String = Environment.CurrentDirectory
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        ' Plug-ins are looked up under plugins\<type> relative to the current directory, so the
        ' test builds that layout in a temporary folder and switches into it.
        Directory.CreateDirectory(Path.Combine(folder, "plugins", "gbaplug"))
        Dim assembly As String = GetType(PluginFormats).Assembly.Location
        File.Copy(assembly, Path.Combine(folder, "plugins", "gbaplug", Path.GetFileName(assembly)))
        Try
            Environment.CurrentDirectory = folder
            ' The plug-in format is listed after the built-in Raw Format.
            Assert.Equal({"Raw Format", "Plug-in Format"}, Converter.GetSaveFormats("gbaplug").Select(Function(f) f.Name))
            Assert.Equal("plg", Converter.GetSaveFormatByFriendlyName("Plug-in Format", "gbaplug").FileExtension)
        Finally
            ' The directory is restored before the temporary folder is deleted, and in Finally so
            ' a failed assertion cannot leave it changed.
            Environment.CurrentDirectory = previous
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class

''' <summary>
''' A plug-in format collection; the test copies this assembly into a plugins folder.
''' </summary>
Public Class PluginFormats
    Implements SaveFormatCollection

    Public ReadOnly Property SaveFormats As List(Of SaveFormat) Implements SaveFormatCollection.SaveFormats
        Get
            ' The plug-in reuses RawFormat under its own name and the extension "plg", with no
            ' fixed sizes.
            Return New List(Of SaveFormat) From {New Converter.RawFormat("Plug-in Format", "plg", Converter.EmptyIntArray)}
        End Get
    End Property
End Class
