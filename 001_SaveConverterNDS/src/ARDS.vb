Imports SaveFormatInterface.Interfaces
Namespace ARDS
    Public Class Formats
        Implements SaveFormatCollection

        Public ReadOnly Property SaveFormats() As List(Of SaveFormat) Implements SaveFormatCollection.SaveFormats
            Get
                Dim formats As New List(Of SaveFormat)
                formats.Add(New DucFormat)
                Return formats
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A .duc file is a 164-byte header followed by the raw save. The header holds the game name,
    ''' save name and description, taken one a line from ExtendedData.
    ''' </summary>
    Public Class DucFormat
        Inherits Converter.RawFormat
        Implements SaveFormat

        Private Const HeaderLength As Integer = 164

        Public Shadows Function ToRaw(Type As Byte()) As Byte() Implements SaveFormat.ToRaw
            Dim raw(Type.Length - HeaderLength - 1) As Byte
            Array.Copy(Type, HeaderLength, raw, 0, raw.Length)
            Return raw
        End Function

        Public Shadows Function ToType(RAW() As Byte) As Byte() Implements SaveFormat.ToType
            Dim duc(HeaderLength + RAW.Length - 1) As Byte
            Dim texts() As String = {}
            If ExtendedData IsNot Nothing Then
                texts = ExtendedData.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            End If
            ' Game name at 4 (23 bytes), save name at 32 (31 bytes), description at 64 (70 bytes);
            ' each text is cut so that its field still ends in 00.
            Dim offsets() As Integer = {4, 32, 64}
            Dim lengths() As Integer = {23, 31, 70}
            For i As Integer = 0 To Math.Min(texts.Length, 3) - 1
                Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(texts(i))
                Array.Copy(bytes, 0, duc, offsets(i), Math.Min(bytes.Length, lengths(i) - 1))
            Next
            duc(27) = &HA1
            duc(163) = &HC0
            RAW.CopyTo(duc, HeaderLength)
            Return duc
        End Function

        Public Sub New()
            MyBase.New("Action Replay DS Media Edition", "duc", Converter.EmptyIntArray)
        End Sub
    End Class
End Namespace
