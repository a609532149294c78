Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
''' <summary>
''' Wraps one RijndaelManaged with lazily created encryptor and decryptor transforms bound to Key
''' and IV. The byte and stream methods do the work, and the string methods convert UTF-8 text to
''' and from BitConverter-style dash hex. Dispose releases the transforms and zeroes the key
''' material.
''' </summary>
Public Class RijndaelCrypto
    Implements IDisposable

    ''' <summary>
    ''' Set by the string constructor or by GenerateKeys; the parameterless constructor leaves both
    ''' Nothing until GenerateKeys runs.
    ''' </summary>
    Private Key As Byte()
    Private IV As Byte()
    Private RijndaelManaged As RijndaelManaged

    Private _Encryptor As ICryptoTransform
    ''' <summary>
    ''' Created on first use with the Key and IV current at that moment, then cached and reused by
    ''' every Encrypt call, so calling GenerateKeys afterwards does not change an existing
    ''' transform.
    ''' </summary>
    Private ReadOnly Property Encryptor() As ICryptoTransform
        Get
            If _Encryptor Is Nothing Then
                _Encryptor = RijndaelManaged.CreateEncryptor(Key, IV)
            End If

            Return _Encryptor
        End Get
    End Property

    Private _Decryptor As ICryptoTransform
    Private ReadOnly Property Decryptor() As ICryptoTransform
        Get
            If _Decryptor Is Nothing Then
                _Decryptor = RijndaelManaged.CreateDecryptor(Key, IV)
            End If

            Return _Decryptor
        End Get
    End Property

    Public Sub New()
        RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()
    End Sub

    Public Sub New(key As String, iv As String)
        RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()

        Me.Key = HexStringToBytes(key)
        Me.IV = HexStringToBytes(iv)
    End Sub


    ''' <summary>
    ''' Replaces Key and IV with random values from the algorithm; it only takes effect if it runs
    ''' before the first encrypt or decrypt creates the cached transforms.
    ''' </summary>
    Public Sub GenerateKeys()
        With RijndaelManaged
            .GenerateKey()
            Key = .Key
            .GenerateIV()
            IV = .IV
        End With
    End Sub

    ''' <summary>
    ''' Zeroes the arrays in place, so the bytes are wiped rather than just dropped.
    ''' </summary>
    Private Sub ClearKeyIV()
        Array.Clear(Key, 0, Key.Length)
        Array.Clear(IV, 0, IV.Length)
    End Sub

#Region "Byte"
    ''' <summary>
    ''' FlushFinalBlock writes the padded last block; if it were skipped, the trailing partial block
    ''' would be missing from output.
    ''' </summary>
    Public Sub Encrypt(input As Stream, output As Stream)
        Using cryptStream = New CryptoStream(output, Encryptor, CryptoStreamMode.Write)
            input.CopyTo(cryptStream)
            If Not cryptStream.HasFlushedFinalBlock Then
                cryptStream.FlushFinalBlock()
            End If
            output.Flush()
        End Using
    End Sub

    ''' <summary>
    ''' With the algorithm's default CBC mode and PKCS7 padding, output is rounded up to whole
    ''' 16-byte blocks: 5 input bytes give 16, and 16 give 32.
    ''' </summary>
    Public Function Encrypt(data As Byte()) As Byte()
        Using inputStream As New MemoryStream()
            inputStream.Write(data, 0, data.Length)
            ' Rewinds after writing; otherwise CopyTo would start at the end and encrypt nothing.
            inputStream.Position = 0
            Using outputStream As New MemoryStream()
                Encrypt(inputStream, outputStream)
                Return outputStream.ToArray()
            End Using
        End Using
    End Function
#End Region

#Region "String"
    ''' <summary>
    ''' Nothing or empty text returns "" without encrypting. Example: "abc" gives 3 UTF-8 bytes,
    ''' then one 16-byte block, then 16 hex pairs joined by 15 dashes, which is 47 characters.
    ''' </summary>
    Public Function Encrypt(text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return ""
        End If

        Dim bytes = StringToBytes(text)
        Dim encryptBytes = Encrypt(bytes)
        Return BytesToHexString(encryptBytes)
    End Function
#End Region

#Region "CryptoStream"
    ''' <summary>
    ''' Returns the subclass so that disposing a stream that was not read to the end does not raise
    ''' final-block errors; the caller owns and disposes it.
    ''' </summary>
    Public Function GetDecryptStream(input As Stream) As CryptoStream
        Return New CryptoStreamNoEx(input, Decryptor, CryptoStreamMode.Read)
    End Function
#End Region

#Region "Byte"
    ''' <summary>
    ''' Reads decrypted bytes through the crypto stream until the input ends.
    ''' </summary>
    Public Sub Decrypt(input As Stream, output As Stream)
        Using crypto = GetDecryptStream(input)
            crypto.CopyTo(output)
            output.Flush()
        End Using
    End Sub

    Public Function Decrypt(data As Byte()) As Byte()
        Using inputStream As New MemoryStream(data)
            inputStream.Position = 0
            Using outputStream As New MemoryStream()
                Decrypt(inputStream, outputStream)
                Return outputStream.ToArray()
            End Using
        End Using
    End Function
#End Region

#Region "String"
    ''' <summary>
    ''' Reverse of Encrypt(String): dash hex to bytes, decrypt, then UTF-8 decode; Nothing or empty
    ''' gives "".
    ''' </summary>
    Public Function Decrypt(text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return ""
        End If

        Dim encryptedBytes = HexStringToBytes(text)
        Dim bytes = Decrypt(encryptedBytes)
        Return BytesToString(bytes)
    End Function
#End Region

#Region "Convert"
    ''' <summary>
    ''' Produces uppercase two-digit groups joined by "-", for example {10, 255} becomes "0A-FF",
    ''' which HexStringToBytes reads back.
    ''' </summary>
    Private Shared Function BytesToHexString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes)
    End Function

    ''' <summary>
    ''' Sizes the array from the number of dash-separated parts and parses each as hex, so "0A-FF"
    ''' becomes {10, 255}; a part that is not valid hex makes Byte.Parse throw FormatException.
    ''' </summary>
    Private Shared Function HexStringToBytes(hexString As String) As Byte()
        Dim strings As String() = hexString.Split("-"c)
        Dim bytes(strings.GetUpperBound(0)) As Byte

        Dim i As Integer = 0
        For Each s As String In strings
            bytes(i) = Byte.Parse(s, NumberStyles.HexNumber)
            i += 1
        Next
        Return bytes
    End Function

    Private Shared Function StringToBytes([string] As String) As Byte()
        Return Encoding.UTF8.GetBytes([string])
    End Function

    Private Shared Function BytesToString(bytes As Byte()) As String
        Return Encoding.UTF8.GetString(bytes)
    End Function
#End Region

#Region "Dispose"
    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue makes repeated calls no-ops; resources are released only on the disposing
    ''' path.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _Encryptor IsNot Nothing Then
                    _Encryptor.Dispose()
                    _Encryptor = Nothing
                End If
                If _Decryptor IsNot Nothing Then
                    _Decryptor.Dispose()
                    _Decryptor = Nothing
                End If
                If RijndaelManaged IsNot Nothing Then
                    RijndaelManaged.Dispose()
                    RijndaelManaged = Nothing
                End If

                ClearKeyIV()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class


''' <summary>
''' CryptoStream that, when a readable stream is disposed before its final block was processed,
''' suppresses that final step.
''' </summary>
Friend Class CryptoStreamNoEx
    Inherits CryptoStream

    Friend Sub New(s As Stream, cryptor As ICryptoTransform, mode As CryptoStreamMode)
        MyBase.New(s, cryptor, mode)
    End Sub

#Region "Override"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'Ignore errors from FlushFinalBlock
        If Me.CanRead AndAlso Not HasFlushedFinalBlock Then
            ' Sets the base type's private flag so that the base Dispose treats the final block as
            ' already transformed and skips it.
            Me.[GetType]().BaseType.GetField("_finalBlockTransformed", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.SetField).SetValue(Me, True)

        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region
End Class

End Namespace
