Imports System.IO
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.IO.Compression

Namespace Utility
    Public Class File : Inherits FileSystemObject

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Goes through the path constructor, so the new object shares no cached contents or
        ''' compressed flag with the source.
        ''' </summary>
        Public Sub New(ByVal file As File)
            Me.New(file.FullName)
        End Sub
        Public Sub New(ByVal file As FileInfo)
            Me.New(file.FullName)
        End Sub

        ''' <summary>
        ''' Builds a new object on each access.
        ''' </summary>
        Public Shared ReadOnly Property CurrentExecutable() As ExecutableFile
            Get
                Return New ExecutableFile(Application.ExecutablePath)
            End Get
        End Property

#Region " Static File Writing "

        ''' <summary>
        ''' Contents go through ASCII, so any character outside ASCII is saved as '?'. Save writes
        ''' every byte, replacing any existing file.
        ''' </summary>
        Public Shared Sub Write(ByVal path As String, ByVal contents As String)
            Dim f As New File(path)
            f.Contents = contents
            f.Save()
        End Sub
        ''' <summary>
        ''' DictionaryEntry items become "key: value" lines and everything else uses ToString. An
        ''' item or value that is Nothing throws NullReferenceException.
        ''' </summary>
        Public Shared Sub Write(ByVal path As String, ByVal col As ICollection)
            Dim sb As New Text.StringBuilder
            For Each item As Object In col
                If TypeOf item Is DictionaryEntry Then
                    sb.AppendLine(item.Key & ": " & item.Value.ToString)
                Else
                    sb.AppendLine(item.ToString)
                End If
            Next
            Write(path, sb.ToString)
        End Sub
        ''' <summary>
        ''' Lines follow the Hashtable's enumeration order, which is not insertion order.
        ''' </summary>
        Public Shared Sub Write(ByVal path As String, ByVal hash As Hashtable)
            Dim sb As New Text.StringBuilder
            Dim de As DictionaryEntry
            With hash.GetEnumerator
                While .MoveNext
                    de = .Current
                    sb.AppendLine(de.Key & ": " & de.Value.ToString)
                End While
            End With
            Write(path, sb.ToString)
        End Sub

#End Region

#Region " Construction and Properties "

        Public Sub New(ByVal path As String)
            MyBase.New(New FileInfo(If(FileSystemObject.IsLocalUri(path), New Uri(path).LocalPath, path)))
        End Sub

        Public Shared ReadOnly Property InvalidPathChars() As Char()
            Get
                Return System.IO.Path.GetInvalidPathChars
            End Get
        End Property

        Public Shared Function ChangeExtension(ByVal path As String, ByVal ext As String) As String
            Return System.IO.Path.ChangeExtension(path, ext)
        End Function

        Public Shared Function GetFileName(ByVal path As String) As String
            Return System.IO.Path.GetFileName(path)
        End Function
        Public Shared Function Combine(ByVal path1 As String, ByVal path2 As String) As String
            Return System.IO.Path.Combine(path1, path2)
        End Function

#End Region

#Region " Methods from System.IO.FileInfo: Open, Save, Delete, CopyTo "
        Public Function OpenWrite() As FileStream
            Return Me.ToFileInfo.OpenWrite()
        End Function

        Public Overrides Sub CopyTo(ByVal fso As FileSystemObject)
            Me.CopyTo(fso, False)
        End Sub

        Public Overrides Sub CopyTo(ByVal dst As FileSystemObject, ByVal overwrite As Boolean)
            ' Passes testLength False, so the copy always happens.
            Me.CopyTo(dst, overwrite, False)
        End Sub

#End Region

#Region " File contents as binary and string "

        ''' <summary>
        ''' In-memory copy of the file's bytes, where Nothing means not loaded yet. Every contents,
        ''' crypto and compression member works on this buffer, and only Save writes it back to
        ''' disk.
        ''' </summary>
        Private mbinContents As Byte() = Nothing

        ''' <summary>
        ''' Returns ascii string contained within this file.
        ''' </summary>
        Public Property Contents() As String
            Get
                ' Decodes as ASCII, so bytes above 127 read as '?'. A missing file gives Nothing
                ' rather than an empty string.
                Dim b As Byte() = Me.BinaryContents
                If b Is Nothing Then
                    Return Nothing
                Else
                    Return System.Text.Encoding.ASCII.GetString(Me.BinaryContents)
                End If
            End Get
            Set(ByVal value As String)
                ' Only replaces the buffer; the disk stays unchanged until Save.
                mbinContents = System.Text.Encoding.ASCII.GetBytes(value)
            End Set
        End Property
        Public Property BinaryContents() As Byte()
            Get
                ' Loads from disk only once. After that, changes made to the file on disk are not
                ' seen until FreeContent or Reload clears the buffer.
                If (mbinContents Is Nothing) Then
                    If Not Me.Exists(True) Then Return Nothing
                    Using fs As New FileStream(Me.FullName, FileMode.Open, FileAccess.Read)
                        ' The upper bound is length minus one, giving an array of exactly Length
                        ' bytes; a zero-length file gives an empty array. A file longer than
                        ' Int32.MaxValue bytes makes Convert.ToInt32 throw OverflowException.
                        ReDim mbinContents(Convert.ToInt32(fs.Length - 1))
                        fs.Read(mbinContents, 0, Convert.ToInt32(fs.Length))
                    End Using
                End If
                Return mbinContents
            End Get
            Set(ByVal value As Byte())
                mbinContents = value
            End Set
        End Property

        Public Sub FreeContent()
            ' Any unsaved edits in the buffer are lost here, and the next read reloads from disk.
            mbinContents = Nothing
            GC.Collect()
        End Sub

        ''' <summary>
        ''' Reloading is lazy: clearing the buffer makes the next BinaryContents access read the
        ''' file again.
        ''' </summary>
        Public Sub Reload()
            FreeContent()
        End Sub

        ''' <summary>
        ''' The bytes already held stay as they are; only the new line goes through ASCII.
        ''' </summary>
        Public Overridable Sub AppendLine(ByVal line As String)
            Dim b As Byte() = Me.BinaryContents
            If b Is Nothing Then b = New Byte() {}
            ' vbNewLine adds CR LF, so "ab" followed by AppendLine("c") holds a, b, c, 13, 10. The
            ' result stays in memory until Save.
            Me.BinaryContents = b.Concat(System.Text.Encoding.ASCII.GetBytes(line & vbNewLine)).ToArray
        End Sub

        Public ReadOnly Property Lines() As ArrayList
            Get
                Dim line As String
                Dim al As New ArrayList
                ' ReadLine splits on CR, LF or CR LF and drops the terminators. A missing file
                ' gives Nothing contents, which StringReader rejects with ArgumentNullException.
                Using tr As New StringReader(Me.Contents)
                    While True
                        line = tr.ReadLine()
                        If line Is Nothing Then Exit While
                        al.Add(line)
                    End While
                End Using
                Return al
            End Get
        End Property

#End Region

#Region " Encoding and Decoding contents using DES Cryptography. "

        Public Shared Sub DecryptFile(ByVal inFile As File, ByVal outFile As File, ByVal pwd As String)
            'Create a DES decryptor from the DES instance.
            Dim DES As New DESCryptoServiceProvider
            ' Key and IV are the same ASCII bytes of pwd. DES needs exactly 8 bytes for each, so
            ' any other length makes these setters throw CryptographicException.
            DES.Key = Text.ASCIIEncoding.ASCII.GetBytes(pwd)
            DES.IV = Text.ASCIIEncoding.ASCII.GetBytes(pwd)
            'Create a file stream to read the encrypted file back.
            Using fsread As New FileStream(inFile.FullName, FileMode.Open, FileAccess.Read)
                'Create the streams used for decryption.
                Using encStream As New CryptoStream(fsread, DES.CreateDecryptor, CryptoStreamMode.Read)
                    'Put the encStream in a StreamWriter to decode to a file
                    Using fsDecrypted As New StreamWriter(outFile.FullName)

                        ' StreamReader decodes the plaintext as text (UTF-8 unless a byte-order
                        ' mark says otherwise), and StreamWriter writes it out as UTF-8.
                        fsDecrypted.Write(New StreamReader(encStream).ReadToEnd)
                        fsDecrypted.Flush()
                        fsDecrypted.Close()
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        '''  New methods which works directly on byte contents
        ''' </summary>
        Public Sub SOSDecrypt(ByVal key As String)
            ' Uses the provider's defaults of CBC mode and PKCS7 padding, so data encrypted by
            ' SOSEncrypt or EncryptToFile with the same key round-trips.
            Dim des As New DESCryptoServiceProvider
            Dim outMemoryStream As New MemoryStream()
            Dim cStream As CryptoStream
            des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
            des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
            cStream = New CryptoStream(outMemoryStream, des.CreateDecryptor, CryptoStreamMode.Write)
            cStream.Write(BinaryContents, 0, BinaryContents.Length)
            ' Removes the padding, and may throw CryptographicException on a wrong key. The buffer
            ' is replaced only after this succeeds.
            cStream.FlushFinalBlock()
            mbinContents = outMemoryStream.ToArray

        End Sub

        ''' <summary>
        ''' New methods which works directly on byte contents
        ''' </summary>
        Public Sub SOSEncrypt(ByVal key As String)
            Using des As New DESCryptoServiceProvider
                des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
                des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
                Using outMemoryStream As New MemoryStream()

                    Using cStream As New CryptoStream(outMemoryStream, _
                                                      des.CreateEncryptor, _
                                                      CryptoStreamMode.Write)
                        cStream.Write(Me.BinaryContents, 0, Me.BinaryContents.Length)
                    End Using
                    mbinContents = outMemoryStream.ToArray
                End Using
            End Using
        End Sub

        Public Sub EncryptToFile(ByVal file As File, ByVal key As String)
            Me.CryptToFile(file, key, True)
        End Sub
        Public Sub DecryptToFile(ByVal file As File, ByVal key As String)
            Me.CryptToFile(file, key, False)
        End Sub

        ''' <summary>
        ''' Runs the whole buffer through the chosen transform into the target file. FileMode.Create
        ''' truncates any existing file.
        ''' </summary>
        Private Sub CryptToFile(ByVal file As File, ByVal key As String, ByVal encrypt As Boolean)
            Dim des As New DESCryptoServiceProvider
            Dim fs As FileStream
            Dim cs As CryptoStream

            With des
                .Key = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
                .IV = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
                Dim Transformer As ICryptoTransform = If(encrypt, .CreateEncryptor, .CreateDecryptor)
                ' The file is opened only once the key is taken, so a bad key leaves it untouched.
                fs = New FileStream(file.FullName, FileMode.Create, FileAccess.Write)
                cs = New CryptoStream(fs, Transformer, CryptoStreamMode.Write)
            End With
            Try
                cs.Write(Me.BinaryContents, 0, Me.BinaryContents.Length)
            Finally
                'included just in case of an error/exception
                If Not cs Is Nothing Then cs.Dispose()
            End Try
        End Sub

        Public Sub DecryptToFile(ByVal file As File, ByVal key As String, ByVal encoder As System.Text.Encoding)
            Dim des As New DESCryptoServiceProvider
            Dim ms As New MemoryStream()
            Dim cs As CryptoStream
            Dim sw As StreamWriter

            With des
                .Key = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
                .IV = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
                cs = New CryptoStream(ms, des.CreateDecryptor, CryptoStreamMode.Write)
            End With
            ' Decrypts fully into memory first. If the final block fails when cs is disposed, the
            ' exception leaves before the target file is opened, so the file stays unchanged.
            Try
                cs.Write(Me.BinaryContents, 0, Me.BinaryContents.Length)
            Finally
                If Not cs Is Nothing Then cs.Dispose()
            End Try
            sw = New StreamWriter(file.FullName, False)
            Try
                ' The encoder only decodes the plaintext bytes; StreamWriter always writes the
                ' text as UTF-8.
                sw.Write(encoder.GetString(ms.ToArray))
            Finally
                If Not sw Is Nothing Then sw.Dispose()
            End Try
        End Sub

#End Region

#Region " Compressing and Decompressing "

        Private Sub Compress()
            Using ms As New MemoryStream()
                ' The GZipStream must be disposed before ToArray so that its final block and
                ' footer reach the MemoryStream.
                Using gz As New GZipStream(ms, CompressionMode.Compress)
                    gz.Write(Me.BinaryContents, 0, Me.BinaryContents.Length)
                End Using
                Me.BinaryContents = ms.ToArray
                Me.IsCompressed = True
            End Using
        End Sub
        Public Sub Decompress()
            Dim buffer(4095) As Byte 'read 4k bytes at a time
            Dim s As Integer = 0
            Using gz As New GZipStream(New MemoryStream(Me.BinaryContents), CompressionMode.Decompress)
                Using ms As New MemoryStream
                    Do
                        ' Reads 4 KB at a time until Read returns 0. Data that is not gzip throws
                        ' InvalidDataException.
                        s = gz.Read(buffer, 0, 4096)
                        If s > 0 Then ms.Write(buffer, 0, s)
                    Loop While s > 0

                    Me.BinaryContents = ms.ToArray
                End Using
            End Using
            Me.IsCompressed = False
        End Sub

        Public Sub EnsureDecompressed()
            ' Relies on the IsCompressed flag, not on the bytes themselves.
            If Me.IsCompressed Then Me.Decompress()
        End Sub
        Public Sub EnsureCompressed()
            If Not Me.IsCompressed Then Me.Compress()
        End Sub

        ''' <summary>
        ''' A plain flag that is never detected from the data. It is set by Compress, cleared by
        ''' Decompress, or set by callers.
        ''' </summary>
        Public Property IsCompressed() As Boolean
            Get
                Return mIsCompressed
            End Get
            Set(ByVal value As Boolean)
                mIsCompressed = value
            End Set
        End Property
        Private mIsCompressed As Boolean

#End Region

#Region " File-Specific Properties: IsEmpty, Binary/String, Open/Create as text, save(), copyto() "

        ''' <summary>
        ''' Nothing for a missing file. Otherwise the answer comes from the buffer, which may hold
        ''' unsaved edits rather than what is on disk.
        ''' </summary>
        Public Overrides ReadOnly Property IsEmpty() As Boolean?
            Get
                If Not Me.Exists Then Return Nothing
                Return BinaryContents.Count = 0
            End Get
        End Property

        Public Function OpenText() As StreamReader
            Return Me.ToFileInfo.OpenText
        End Function

        Public Function CreateText() As StreamWriter
            Return Me.ToFileInfo.CreateText
        End Function

        Public Overloads Sub Save(ByVal testLength As Boolean)
            ' Compares lengths only, so a 10-byte file whose buffer has one byte changed is not
            ' written when testLength is True.
            If testLength AndAlso Me.Length(True) = BinaryContents.Length Then Return
            System.IO.File.WriteAllBytes(Me.FullName, BinaryContents)
        End Sub
        Public Overloads Sub Save()
            Me.Save(False)
        End Sub

        ''' <summary>
        '''  Copies this file to the destination.
        ''' </summary>
        ''' <param name="dst">The destination -- an existing file or folder.</param>
        ''' <param name="overwrite">Whether to overwrite an existing file</param>
        ''' <param name="testLength">Skip the copy if the destination exists with the same length</param>
        Public Overloads Sub CopyTo( _
            ByVal dst As FileSystemObject, _
            ByVal overwrite As Boolean, _
            ByVal testLength As Boolean)

            ' A folder destination becomes a file with this file's name inside it. When overwrite
            ' is False and the target exists, FileInfo.CopyTo throws IOException.
            If dst.IsFolder Then dst = dst.ToFolder.NewFile(Me.Name)
            If Not testLength OrElse Not dst.Exists(False) OrElse (Me.Length(False) <> dst.Length(False)) Then
                Me.ToFileInfo.CopyTo(dst.FullName, overwrite)
            End If
            ' Raised even when the length test skipped the copy.
            Me.RaiseAfterCopy(Me, dst)
        End Sub

#End Region

#Region " xml files "

        Public ReadOnly Property NameWithoutExtension() As String
            Get
                ' Strips only the last extension, so "a.tar.gz" gives "a.tar".
                Return Path.GetFileNameWithoutExtension(Me.FullName)
            End Get
        End Property

        Public Function ToXML() As Xml.XmlDocument
            Dim d As New Xml.XmlDocument()
            ' With no resolver, external DTDs and entities referenced by the document are not
            ' fetched.
            d.XmlResolver = Nothing
            d.Load(Me.FullName)
            Return d
        End Function

#End Region

#Region " Changing/hacking extensions "

        Public Property Extension() As String
            Get
                Dim ext As String = Path.GetExtension(Me.FullName)
                If ext <> "" Then
                    ' Drops the leading dot, so "report.txt" gives "txt"; a name with no extension
                    ' gives "".
                    Return ext.Substring(1)
                Else
                    Return ""
                End If
            End Get
            Set(ByVal value As String)
                ' To set: rebuild the full name from the name without
                ' extension and the new extension.
                Me.FullName = Me.Parent.NewFile( _
                    Me.NameWithoutExtension).FullName
                ' An empty value leaves a trailing dot, so "report.txt" becomes "report.".
                Me.FullName &= "." & value
            End Set
        End Property

        Public Function Clone() As File
            ' The clone starts with no buffer and an uncompressed flag, and reads from disk on
            ' first access.
            Return New File(Me)
        End Function
        Public Function Clone(ByVal newExtension As String) As File
            Dim f As File = Me.Clone
            ' Only the clone's path changes; the original object is untouched.
            f.Extension = newExtension
            Return f
        End Function

#End Region


#Region " Base64 Encode/Decode file contents "

        Public Property Base64Content() As String
            Get
                ' Encodes the buffer, loading it from disk if needed.
                Return Convert.ToBase64String(Me.BinaryContents)
            End Get
            Set(ByVal value As String)
                Me.BinaryContents = Convert.FromBase64String(value)
            End Set
        End Property

        Public WriteOnly Property CompressedBase64Content() As String
            Set(ByVal value As String)
                Me.Base64Content = value

                ' Decompress the contents
                If Not Me.IsCompressed Then Me.Decompress()
            End Set
        End Property

#End Region

    End Class


End Namespace
