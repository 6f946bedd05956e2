Imports SaveFormatInterface.Interfaces
Namespace DeSmuMe
    Public Class Formats
        Implements SaveFormatCollection

        Public ReadOnly Property SaveFormats() As List(Of SaveFormat) Implements SaveFormatCollection.SaveFormats
            Get
                Dim formats As New List(Of SaveFormat)
                formats.Add(New DsvFormat)
                Return formats
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A .dsv file is the raw save followed by DeSmuME's 122-byte footer.
    ''' </summary>
    Public Class DsvFormat
        Inherits Converter.RawFormat
        Implements SaveFormat

        Public Shadows Function ToRaw(Type As Byte()) As Byte() Implements SaveFormat.ToRaw
            Dim raw(Type.Length - My.Resources.dsvfooter.Length - 1) As Byte
            Array.Copy(Type, raw, raw.Length)
            Return raw
        End Function

        Public Shadows Function ToType(RAW() As Byte) As Byte() Implements SaveFormat.ToType
            Dim footer() As Byte = My.Resources.dsvfooter.Clone
            Dim address As Integer = 3
            If RAW.Length <= &H200 Then
                address = 1
            ElseIf RAW.Length <= &H10000 Then
                address = 2
            End If
            ' The six words after the 82-character text: actual size, padded size, save type
            ' (0 lets DeSmuME infer it from the size), address size, memory size, version.
            Dim words() As Integer = {RAW.Length, RAW.Length, 0, address, RAW.Length, 0}
            For i As Integer = 0 To words.Length - 1
                BitConverter.GetBytes(words(i)).CopyTo(footer, 82 + i * 4)
            Next
            Dim dsv(RAW.Length + footer.Length - 1) As Byte
            RAW.CopyTo(dsv, 0)
            footer.CopyTo(dsv, RAW.Length)
            Return dsv
        End Function

        Public Sub New()
            MyBase.New("DeSmuME", "dsv", Converter.EmptyIntArray)
        End Sub
    End Class
End Namespace
