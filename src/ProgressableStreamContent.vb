' Wraps another HttpContent and copies its bytes to the request stream in fixed-size chunks,
' reporting whole-percent upload progress through an optional callback. The constructor copies the
' wrapped content's headers onto the wrapper, so the request carries the same content type and
' length. TryComputeLength passes on the wrapped content's declared length, and serialization uses
' it as the base for the percentage. Disposing the wrapper also disposes the wrapped content.
Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.IO

Friend Class ProgressableStreamContent
    Inherits HttpContent

    ''' <summary>
    ''' 4096 * 5 gives a 20480-byte chunk when the caller passes no size.
    ''' </summary>
    Private Const defaultBufferSize As Integer = 4096 * 5

    Private content As HttpContent
    Private bufferSize As Integer
    Private progress As System.Action(Of Integer)

    Public Sub New(ByVal content As HttpContent, ByVal progress As System.Action(Of Integer))
        Me.New(content, defaultBufferSize, progress)
    End Sub

    Public Sub New(ByVal content As HttpContent, ByVal bufferSize As Integer, ByVal progress As System.Action(Of Integer))
        If content Is Nothing Then
            Throw New ArgumentNullException("content")
        End If
        If bufferSize <= 0 Then
            Throw New ArgumentOutOfRangeException("bufferSize")
        End If

        Me.content = content
        Me.bufferSize = bufferSize
        Me.progress = progress

        ' Without this copy the outgoing request would lack the wrapped content's type and length
        ' headers.
        For Each h As KeyValuePair(Of String, IEnumerable(Of String)) In content.Headers
            Me.Headers.Add(h.Key, h.Value)
        Next
    End Sub

    Protected Overrides Function SerializeToStreamAsync(stream As Stream, context As TransportContext) As Task

        Return Task.Run(Async Function()

                            ' VB array bounds are inclusive, so bufferSize - 1 gives exactly
                            ' bufferSize bytes.
                            Dim buffer(bufferSize - 1) As Byte
                            Dim size = 0L
                            ' The Boolean result is ignored; an undeclared length leaves size at
                            ' 0, which turns off the percentage below.
                            Me.TryComputeLength(size)
                            Dim uploaded = 0

                            Dim lastPerc As Integer = 0

                            Using inStream As Stream = Await content.ReadAsStreamAsync

                                While True

                                    Dim length = inStream.Read(buffer, 0, buffer.Length)
                                    If length <= 0 Then
                                        Exit While
                                    End If

                                    uploaded = uploaded + length
                                    ' Example: 8192 of 40960 bytes uploaded gives 20. Without a known
                                    ' total the percentage stays 0.
                                    Dim currPerc As Integer = If(size > 0, uploaded / size * 100, 0)
                                    ' Calling only on a change reports each percentage once, even
                                    ' when many chunks round to the same value; a Nothing callback
                                    ' is skipped by the ?. call.
                                    If currPerc <> lastPerc Then
                                        lastPerc = currPerc
                                        progress?.Invoke(lastPerc)
                                    End If

                                    stream.Write(buffer, 0, length)

                                    ' Flushing after every chunk pushes the bytes out before the
                                    ' next read, so the progress reported tracks data actually
                                    ' handed on.
                                    stream.Flush()
                                End While

                            End Using
                            stream.Flush()

                        End Function)

    End Function

    Protected Overrides Function TryComputeLength(ByRef length As Long) As Boolean
        ' An unknown length of the wrapped content stays unknown, so the request is sent chunked.
        length = content.Headers.ContentLength.GetValueOrDefault()
        Return content.Headers.ContentLength.HasValue
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            content.Dispose
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
