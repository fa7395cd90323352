' Stand-in for the COM library ADODB (there is no COM here): the Stream members that PrinoRen.Web's Mht calls.
Imports System.Text

Namespace ADODB

    Public Enum StreamWriteEnum
        adWriteChar = 0
    End Enum

    ''' <summary>
    ''' Bytes, written and read as text in the stream's Charset.
    ''' </summary>
    Public Class Stream
        Private ReadOnly _data As New IO.MemoryStream()
        Private ReadOnly _flushed As Action(Of Byte())

        Public Property Charset As String

        ''' <param name="flushed">Receives the stream's bytes on Flush.</param>
        Friend Sub New(ByVal data As Byte(), ByVal charset As String, Optional ByVal flushed As Action(Of Byte()) = Nothing)
            _data.Write(data, 0, data.Length)
            Me.Charset = charset
            _flushed = flushed
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return CInt(_data.Length)
            End Get
        End Property

        Public Sub WriteText(ByVal Data As String, Optional ByVal Options As StreamWriteEnum = StreamWriteEnum.adWriteChar)
            Dim bytes = Encoding.GetEncoding(Charset).GetBytes(Data)
            _data.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>
        ''' The stream's text from its start, at most NumChars characters (all for -1).
        ''' </summary>
        Public Function ReadText(Optional ByVal NumChars As Integer = -1) As String
            Dim text = Encoding.GetEncoding(Charset).GetString(_data.ToArray())
            Return If(NumChars < 0 OrElse NumChars >= text.Length, text, text.Substring(0, NumChars))
        End Function

        Public Sub Flush()
            If _flushed IsNot Nothing Then _flushed(_data.ToArray())
        End Sub

        Public Sub Close()
            _data.Dispose()
        End Sub
    End Class

End Namespace
