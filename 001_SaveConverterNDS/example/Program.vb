Imports SaveConverterNDS
Imports System.IO
Module Program
    ''' <summary>
    ''' Lists the NDS save formats, or converts one save file:
    ''' source file, source format, target format, target file [, target size, game name, save name, description]
    ''' </summary>
    Sub Main(args As String())
        ' With fewer than four arguments nothing is converted; the usage line is printed, followed
        ' by each "nds" format's name, extension and accepted sizes.
        If args.Length < 4 Then
            Console.WriteLine("Usage: <source file> <source format> <target format> <target file> [target size] [game name] [save name] [description]")
            For Each format As SaveFormatInterface.Interfaces.SaveFormat In Converter.GetSaveFormats("nds")
                Console.WriteLine(format.Name & " (." & format.FileExtension & ") " & String.Join(", ", format.FileSize))
            Next
            Return
        End If
        ' Missing optional arguments become 0 for the target size and empty strings for the three
        ' texts. A non-numeric size makes CInt throw before any file is read.
        Dim options As New ConversionOption(args(0), Converter.GetSaveFormatByFriendlyName(args(1), "nds"), Converter.GetSaveFormatByFriendlyName(args(2), "nds"),
                                            args(3), If(args.Length > 4, CInt(args(4)), 0), If(args.Length > 5, args(5), ""), If(args.Length > 6, args(6), ""), If(args.Length > 7, args(7), ""))
        ' The three texts are joined one per line because DucFormat.ToType splits ExtendedData on
        ' line breaks into its game name, save name and description fields.
        options.TargetFormat.ExtendedData = options.ARDSGameName & vbLf & options.ARDSSaveName & vbLf & options.ARDSDescription
        Dim output() As Byte = Converter.Convert(File.ReadAllBytes(options.SourceFileName), options.SourceFormat, options.TargetFormat, options.TargetSize)
        File.WriteAllBytes(options.TargetFileName, output)
        Console.WriteLine("Wrote " & options.TargetFileName & " (" & options.TargetFormat.Name & ", " & output.Length & " bytes)")
    End Sub
End Module
