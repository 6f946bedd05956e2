Namespace Interfaces
    ''' <summary>
    ''' A save format: converts its own file data to the raw save and back.
    ''' </summary>
    Public Interface SaveFormat
        Property ExtendedData As String
        Property Filename As String
        Property IsOnline As Boolean
        Function ToRaw(Type As Byte()) As Byte()
        Function ToType(RAW As Byte()) As Byte()
        ReadOnly Property CanBeSource As Boolean
        ReadOnly Property CanBeTarget As Boolean
        ReadOnly Property FileExtension As String
        ReadOnly Property FileSize As Integer()
        ReadOnly Property Name As String
    End Interface

    ''' <summary>
    ''' A list of save formats; plug-in DLLs implement it with a parameterless constructor.
    ''' </summary>
    Public Interface SaveFormatCollection
        ReadOnly Property SaveFormats As List(Of SaveFormat)
    End Interface
End Namespace
