' Sends and receives strings over one stream in two wire formats. ReadString and WriteString use
' UTF-16 bytes behind a two-byte length prefix, high byte first. ReadStringFromCpp expects the
' same prefix followed by Shift_JIS bytes. WriteStringToCpp writes raw Shift_JIS bytes with no
' prefix. Each side must pair the matching methods, or lengths and text will be misread.
Imports System.IO
Imports System.Text

Public Class StreamString

    Private ioStream As Stream
    Private streamEncoding As UnicodeEncoding
    Private enc As Encoding = Encoding.GetEncoding("Shift_JIS")

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="ioStream">データの送受信に使うストリーム</param>
    Public Sub New(ByVal ioStream As Stream)
        Me.ioStream = ioStream
        streamEncoding = New UnicodeEncoding()
    End Sub

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so the loop continues until count bytes
    ''' arrive. A zero return means the stream ended early.
    ''' </summary>
    Private Sub ReadFully(ByVal buffer As Byte(), ByVal count As Integer)
        Dim offset As Integer = 0
        While offset < count
            Dim n As Integer = ioStream.Read(buffer, offset, count - offset)
            If n <= 0 Then Throw New EndOfStreamException()
            offset += n
        End While
    End Sub

    ''' <summary>
    ''' データの受信
    ''' </summary>
    ''' <returns>受信した文字列</returns>
    Public Function ReadString() As String
        Dim len As Integer = 0

        Dim hi As Integer = ioStream.ReadByte()
        Dim lo As Integer = ioStream.ReadByte()
        If hi < 0 OrElse lo < 0 Then Throw New EndOfStreamException()
        ' Example: bytes 1 and 44 give 300 bytes, which is 150 UTF-16 characters.
        len = hi * 256 + lo
        Dim inBuffer As Byte() = New Byte(len - 1) {}
        ReadFully(inBuffer, len)

        Return streamEncoding.GetString(inBuffer)

    End Function

    ''' <summary>
    ''' データの送信
    ''' </summary>
    ''' <param name="outString">送信する文字列</param>
    ''' <returns>送信した文字数</returns>
    Public Function WriteString(ByVal outString As String) As Integer
        Dim outBuffer As Byte() = streamEncoding.GetBytes(outString)
        Dim len As Integer = outBuffer.Length

        ' Strings longer than 65535 bytes are cut to that length. The return value still counts
        ' the full byte length plus the two prefix bytes.
        If len > UInt16.MaxValue Then len = CInt(UInt16.MaxValue)

        ' Example: a length of 300 is written as 1 and then 44.
        ioStream.WriteByte(CByte(len \ 256))
        ioStream.WriteByte(CByte(len And 255))
        ioStream.Write(outBuffer, 0, len)
        ioStream.Flush()

        Return outBuffer.Length + 2
    End Function

    ''' <summary>
    ''' データの受信
    ''' </summary>
    ''' <returns>受信した文字列</returns>
    Public Function ReadStringFromCpp() As String
        Dim len As Integer = 0

        len = ioStream.ReadByte() * 256
        len += ioStream.ReadByte()
        ' A ReadByte at end of stream returns -1, which makes len negative and raises the
        ' exception.
        If len < 0 Then Throw New EndOfStreamException()
        Dim inBuffer As Byte() = New Byte(len - 1) {}
        ioStream.Read(inBuffer, 0, len)
        Dim convertResult = enc.GetString(inBuffer)
        Return enc.GetString(inBuffer)
    End Function

    ''' <summary>
    ''' データの送信
    ''' </summary>
    ''' <param name="outString">送信する文字列</param>
    ''' <returns>送信した文字数</returns>
    Public Function WriteStringToCpp(ByVal outString As String) As Integer
        ' No length prefix is written, yet the result still adds 2 to the byte count.
        Dim outBuffer As Byte() = enc.GetBytes(outString)
        Dim len As Integer = outBuffer.Length
        ioStream.Write(outBuffer, 0, len)
        ioStream.Flush()

        Return outBuffer.Length + 2
    End Function
End Class
