' Converts save data between save formats by decoding the input to raw bytes, resizing it, and
' encoding the result in the target format. Converter.Convert chains SourceFormat.ToRaw, then
' Resize, then TargetFormat.ToType. Resize pads with 0xFF or truncates to the requested length,
' and a length of 0 makes it pick a size from where the 0xFF padding begins. GetSaveFormats builds
' the format list from built-in collections chosen by format type, plus any SaveFormatCollection
' implementations found in plugin DLLs. RawFormat is a pass-through format, and the nested
' collections fill lists with instances of it.
Imports SaveFormatInterface.Interfaces
Imports System.IO
''' <summary>
''' Holds the settings for one conversion; the constructor copies each argument into its property
''' unchanged and does no checking.
''' </summary>
Public Class ConversionOption
    Public Property SourceFileName As String
    Public Property SourceFormat As SaveFormat
    Public Property TargetFormat As SaveFormat
    Public Property TargetFileName As String
    Public Property TargetSize As Integer

    Public Property ARDSGameName As String
    Public Property ARDSSaveName As String
    Public Property ARDSDescription As String

    Public Sub New(SourceFile As String, SourceSaveFormat As SaveFormat, TargetSaveFormat As SaveFormat, TargetFile As String, TargetSaveSize As Integer, ARDSExtGameName As String, _
                   ARDSExtSaveName As String, ARDSExtSaveDescription As String)
        SourceFileName = SourceFile
        SourceFormat = SourceSaveFormat
        TargetFormat = TargetSaveFormat
        TargetFileName = TargetFile
        TargetSize = TargetSaveSize
        ARDSGameName = ARDSExtGameName
        ARDSSaveName = ARDSExtSaveName
        ARDSDescription = ARDSExtSaveDescription
    End Sub
End Class
Public Class Converter
    Private _local As Boolean

    ''' <summary>
    ''' Each read builds a new zero-length array, so no two formats share one size array.
    ''' </summary>
    Public Shared ReadOnly Property EmptyIntArray() As Integer()
        Get
            Return New Integer() {}
        End Get
    End Property
    ''' <summary>
    ''' Worked example with TargetSize 0: the source decodes to 65536 bytes whose last non-0xFF byte
    ''' is at index 12287. DetectLength sees an end of 12288, which falls between 8192 and 32768, so
    ''' it picks 32768, and the output is the first 32768 bytes. When the raw length already equals
    ''' the target, Resize copies nothing, so pass-through formats hand back the caller's own Input
    ''' array.
    ''' </summary>
    Public Shared Function Convert(Input As Byte(), SourceFormat As SaveFormat, TargetFormat As SaveFormat, TargetSize As Integer) As Byte()
        Return TargetFormat.ToType(Resize(SourceFormat.ToRaw(Input), TargetSize))
    End Function
    ''' <summary>
    ''' The type is compared in lower case: "nds" gets four built-in collections, and any other
    ''' value gets only the single raw format. Every call creates new collection and format
    ''' instances and loads plugins again.
    ''' </summary>
    Public Shared Function GetSaveFormats(FormatType As String) As List(Of SaveFormat)
        Dim formats As New List(Of SaveFormat)
        Dim collections As New List(Of SaveFormatCollection)
        Select Case FormatType.ToLower
            Case "nds"
                collections.Add(New RawFormatCollection)
                collections.Add(New R4FormatCollection)
                collections.Add(New DeSmuMe.Formats)
                collections.Add(New ARDS.Formats)
            Case Else
                collections.Add(New SingleRawFormatCollection)
        End Select

        ' The plugin folder is resolved against the current working directory and uses FormatType
        ' exactly as passed, not lower-cased; if the folder is missing, only the built-in formats
        ' are returned.
        If Directory.Exists(Path.Combine(Environment.CurrentDirectory, "plugins/" & FormatType)) Then
            For Each nfile As String In Directory.GetFiles(Path.Combine(Environment.CurrentDirectory, "plugins/" & FormatType), "*.dll")
                Dim pluginAssembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(nfile)
                ' A type counts as a collection when SaveFormatCollection is among all the
                ' interfaces it implements, including inherited ones; other types in the DLL are
                ' ignored.
                For Each pluginType As Type In pluginAssembly.GetTypes
                    Dim isCollection As Boolean = False
                    For Each implemented As Type In pluginType.GetInterfaces
                        If implemented Is GetType(SaveFormatCollection) Then
                            isCollection = True
                            Exit For
                        End If
                    Next
                    If isCollection Then
                        ' CreateInstance with the type's full name runs its public parameterless
                        ' constructor, and the object is converted implicitly to
                        ' SaveFormatCollection.
                        Dim pluginCollection As SaveFormatCollection = pluginAssembly.CreateInstance(pluginType.ToString)
                        collections.Add(pluginCollection)
                    End If
                Next
            Next
        End If

        ' Flattens in insertion order: built-in collections first, then plugin collections in file
        ' and type enumeration order.
        For Each c As SaveFormatCollection In collections
            For Each format As SaveFormat In c.SaveFormats
                formats.Add(format)
            Next
        Next
        Return formats
    End Function
    ''' <summary>
    ''' A pass-through format: ToRaw and ToType return the very array they are given. Name,
    ''' extension and size list are fixed at construction.
    ''' </summary>
    Public Class RawFormat
        Implements SaveFormat

        Public Property ExtendedData As String Implements SaveFormat.ExtendedData
        Private _fileextension As String
        Public Property Filename As String Implements SaveFormat.Filename
        Private _filesize() As Integer
        Private _fname As String
        Public Property IsOnline As Boolean Implements SaveFormat.IsOnline

        Public Function ToRaw(Type As Byte()) As Byte() Implements SaveFormat.ToRaw
            Return Type
        End Function

        Public Function ToType(RAW() As Byte) As Byte() Implements SaveFormat.ToType
            Return RAW
        End Function

        Public ReadOnly Property CanBeSource As Boolean Implements SaveFormat.CanBeSource
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CanBeTarget As Boolean Implements SaveFormat.CanBeTarget
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property FileExtension() As String Implements SaveFormat.FileExtension
            Get
                Return _fileextension
            End Get
        End Property

        Public ReadOnly Property FileSize() As Integer() Implements SaveFormat.FileSize
            Get
                Return _filesize
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements SaveFormat.Name
            Get
                Return _fname
            End Get
        End Property
        ''' <summary>
        ''' The display text is Name, the same value GetSaveFormatByFriendlyName compares against.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function


        Public Sub New(Name As String, FileExtension As String, FileSize As Integer())
            _fileextension = FileExtension
            _fname = Name
            _filesize = FileSize
        End Sub
        ''' <summary>
        ''' The default is named "Raw Format" with extension "sav" and an empty size list. It is
        ''' also the fallback returned for unknown names.
        ''' </summary>
        Public Sub New()
            Me.New("Raw Format", "sav", New Integer() {})
        End Sub
    End Class
    ''' <summary>
    ''' Used for every format type other than "nds": a list holding only the default raw format.
    ''' </summary>
    Public Class SingleRawFormatCollection
        Implements SaveFormatCollection

        Public ReadOnly Property SaveFormats() As List(Of SaveFormat) Implements SaveFormatCollection.SaveFormats
            Get
                Dim formats As New List(Of SaveFormat)
                formats.Add(New RawFormat)
                Return formats
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Every entry is pass-through with extension "sav" and an empty size list; they differ only by
    ''' name.
    ''' </summary>
    Public Class RawFormatCollection
        Implements SaveFormatCollection

        Public ReadOnly Property SaveFormats() As List(Of SaveFormat) Implements SaveFormatCollection.SaveFormats
            Get
                Dim formats As New List(Of SaveFormat)
                formats.Add(New RawFormat)
                formats.Add(New RawFormat("Acekard R.P.G.", "sav", EmptyIntArray))
                formats.Add(New RawFormat("Acekard 2 (i)", "sav", EmptyIntArray))
                formats.Add(New RawFormat("Supercard DSONE (i)", "sav", EmptyIntArray))
                formats.Add(New RawFormat("Supercard DSTWO", "sav", EmptyIntArray))
                formats.Add(New RawFormat("EZ Flash V (i)", "sav", EmptyIntArray))
                Return formats
            End Get
        End Property
    End Class

    ''' <summary>
    ''' All entries are pass-through and list 0x80000 (524288 bytes) as their size, and one also
    ''' lists 0x100000. Convert does not read FileSize; the size comes from its TargetSize argument.
    ''' </summary>
    Public Class R4FormatCollection
        Implements SaveFormatCollection

        Public ReadOnly Property SaveFormats() As List(Of SaveFormat) Implements SaveFormatCollection.SaveFormats
            Get
                Dim formats As New List(Of SaveFormat)
                formats.Add(New RawFormat("R4", "sav", {&H80000}))
                formats.Add(New RawFormat("CycloDS", "sav", {&H80000}))
                formats.Add(New RawFormat("EDGE", "sav", {&H80000}))
                formats.Add(New RawFormat("M3 Simply", "sav", {&H80000}))
                formats.Add(New RawFormat("TTDS (i)", "sav", {&H80000}))
                formats.Add(New RawFormat("Supercard CF", "sav", {&H80000}))
                formats.Add(New RawFormat("Supercard SD", "sav", {&H80000}))
                formats.Add(New RawFormat("Ninja DS", "sav", {&H80000}))
                formats.Add(New RawFormat("M3 DS Real", "0", {&H80000}))
                formats.Add(New RawFormat("G6 DS Real", "0", {&H80000}))
                formats.Add(New RawFormat("M3i Zero", "sav", {&H80000, &H100000}))
                Return formats
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Gets a format from a friendly name
    ''' </summary>
    Public Shared Function GetSaveFormatByFriendlyName(FriendlyName As String, FormatType As String) As SaveFormat
        ' The full list, including plugins, is rebuilt on every lookup. Matching is exact and
        ' case-sensitive, and the first match wins, so a duplicate name resolves to the earlier
        ' collection. An unknown name yields a new default RawFormat rather than Nothing.
        For Each frm As SaveFormat In GetSaveFormats(FormatType)
            If frm.Name = FriendlyName Then
                Return frm
            End If
        Next
        Return New RawFormat
    End Function
    ''' <summary>
    ''' Example: Size(0, 8192) gives 8192, while Size(&amp;H80000, 8192) gives &amp;H80000.
    ''' </summary>
    Private Shared Function Size(FormatSize As Integer, CustomSize As Integer) As Integer
        If FormatSize = 0 Then
            Return CustomSize
        Else
            Return FormatSize
        End If
    End Function
    ''' <summary>
    ''' Padding uses 0xFF, the same value DetectLength treats as empty, so padded output detects
    ''' back to where the real data ends. A length of 0 gives an empty array.
    ''' </summary>
    Private Shared Function Blank(Length As Integer) As Byte()
        Dim newarray(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            newarray(i) = &HFF
        Next
        Return newarray
    End Function
    ''' <summary>
    ''' Bytes that exist in RAW are kept and the rest become 0xFF; for example, 3 bytes resized to 5
    ''' give b0 b1 b2 FF FF. Input longer than the target is cut off.
    ''' </summary>
    Private Shared Function Resize(RAW As Byte(), TargetLength As Integer) As Byte()

        ' A target size of 0 asks for the size to be detected from the data.
        If TargetLength = 0 Then
            TargetLength = DetectLength(RAW)
        End If
        If RAW.Length = TargetLength Then
            Return RAW
        Else
            Dim newarray() As Byte = Blank(TargetLength)
            For i As Integer = 0 To TargetLength - 1
                If RAW.Length - 1 >= i Then
                    newarray(i) = RAW(i)
                End If
            Next

            Return newarray
        End If
    End Function

    ''' <summary>
    ''' Scans backward for the last byte that is not 0xFF; end_ is that index plus one. If the input
    ''' is empty or entirely 0xFF, end_ stays 0.
    ''' </summary>
    Private Shared Function DetectLength(RAW As Byte()) As Integer
        Dim end_ As Integer
        For o As Integer = RAW.Length - 1 To 0 Step -1
            If Not RAW(o) = &HFF Then
                end_ = o + 1
                Exit For
            End If
        Next

        ' Data ending beyond 128 MiB is not rounded, and the full input length is kept.
        If end_ > 134217728 Then
            Return RAW.Length
        ElseIf end_ = 134217728 Then
            Return &H8000000
        ElseIf 67108864 < end_ And end_ < 134217728 Then
            Return &H8000000
        ElseIf end_ = 67108864 Then
            Return &H4000000
        ElseIf 33554432 < end_ And end_ < 67108864 Then
            Return &H4000000
        ElseIf end_ = 33554432 Then
            Return &H2000000
        ElseIf 16777216 < end_ And end_ < 33554432 Then
            Return &H2000000
        ElseIf end_ = 16777216 Then
            Return &H1000000
        ElseIf 8388608 < end_ And end_ < 16777216 Then
            Return &H1000000
        ElseIf end_ = 8388608 Then
            Return &H800000
        ElseIf 4194304 < end_ And end_ < 8388608 Then
            Return &H800000
        ElseIf end_ = 4194304 Then
            Return &H400000
        ElseIf 2097152 < end_ And end_ < 4194304 Then
            Return &H400000
        ElseIf end_ = 2097152 Then
            Return &H200000
        ElseIf 1048576 < end_ And end_ < 2097152 Then
            Return &H200000
        ElseIf end_ = 1048576 Then
            Return &H100000
        ElseIf 524288 < end_ And end_ < 1048576 Then
            Return &H100000
        ElseIf end_ = 524288 Then
            Return &H80000
        ElseIf 262144 < end_ And end_ < 524288 Then
            Return &H80000
        ElseIf end_ = 262144 Then
            Return &H40000
        ElseIf 131072 < end_ And end_ < 262144 Then
            Return &H40000
        ElseIf end_ = 131072 Then
            Return &H20000
        ElseIf 65536 < end_ And end_ < 131072 Then
            Return &H20000
        ElseIf end_ = 65536 Then
            Return &H10000
        ElseIf 32768 < end_ And end_ < 65536 Then
            Return &H10000
        ElseIf end_ = 32768 Then
            Return &H8000
        ElseIf 8192 < end_ And end_ < 32768 Then
            Return &H8000
        ElseIf end_ = 8192 Then
            Return &H2000
        ElseIf 512 < end_ And end_ < 8192 Then
            Return &H2000
        ElseIf end_ <= 512 Then
            Return &H200
        Else : Return RAW.Length
        End If

    End Function

    ''' <summary>
    ''' The shared members, Convert among them, do not depend on any instance or on this flag.
    ''' </summary>
    Public Sub New(Local As Boolean)
        _local = Local
    End Sub

End Class
