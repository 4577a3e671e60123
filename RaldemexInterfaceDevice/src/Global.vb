Imports System.Runtime.InteropServices

Module [Global]
    Friend Function BytesToInt(ByRef Bytes() As Byte, ByVal Length As Integer, Optional ByVal Start As Integer = 0) As Integer
        Dim DataPointer As IntPtr
        Dim Int As Int32
        ' More than four bytes cannot fit an Int32, so -1 is returned.
        If Length > 4 Then Return -1

        Dim Data As GCHandle = GCHandle.Alloc(Int, GCHandleType.Pinned)
        Dim Reversed(Length - 1) As Byte

        DataPointer = Data.AddrOfPinnedObject() ' Get Point to Allocated Memory

        'The bytes come most significant first, so a copy of them is reversed for the
        'little-endian Int32, and the caller's array is left as it is
        Array.Copy(Bytes, Start, Reversed, 0, Length)
        Array.Reverse(Reversed)

        'Copy the data from the managed object to umanaged object
        Marshal.Copy(Reversed, 0, DataPointer, Length)

        Int = Marshal.ReadInt32(DataPointer)

        'Release the Handle, because we are Good Citizens !!!
        Data.Free()

        Return Int
    End Function
    ''' <summary>
    ''' Gives the bytes most significant first with leading zero bytes removed, assuming a
    ''' little-endian machine. For example, 258 gives {&amp;H01, &amp;H02} and 0 gives
    ''' {&amp;H00}.
    ''' </summary>
    Friend Function IntToBytes(ByVal Int As Integer) As Byte()
        Dim Bytes(3) As Byte
        Dim Data As GCHandle = GCHandle.Alloc(Bytes, GCHandleType.Pinned)
        Dim DataPointer As IntPtr = Data.AddrOfPinnedObject()
        Dim Index As Integer

        Marshal.Copy(New Integer() {Int}, 0, DataPointer, 1)

        For Index = 3 To 0 Step -1
            Bytes(Index) = Marshal.ReadByte(DataPointer, Index)
        Next

        'Release the Handle, because we are Good Citizens !!!
        Data.Free()

        'strip leading zeros
        For Index = 3 To 0 Step -1
            ' Index 0 is never stripped, so at least one byte is returned.
            If Bytes(Index) = 0 And Index <> 0 Then
                ReDim Preserve Bytes(Index - 1)
            Else
                Exit For
            End If
        Next

        Array.Reverse(Bytes)

        Return Bytes
    End Function

    Friend Function BytesToHexString(ByRef Bytes() As Byte, ByVal Length As Integer, Optional ByVal Start As Integer = 0) As String
        Dim I As Integer

        BytesToHexString = ""
        ' Length is treated as the end index, not a count: Start 1 with Length 3 converts
        ' bytes 1 and 2, giving two upper-case digits each.
        For I = Start To Length - 1
            BytesToHexString &= Hex(Bytes(I)).PadLeft(2, "0"c)
        Next
    End Function
    Friend Function HexStringToBytes(ByVal HexStr As String) As Byte()
        Dim I As Integer
        ' Rounds up to whole bytes. Four digits give 1.4, which rounds to 1 (two bytes). Five
        ' digits give 1.9, which rounds to 2 (three bytes, the last from one digit). An empty
        ' string gives -1, an empty array.
        Dim Bytes(CInt(HexStr.Length / 2 - 0.6)) As Byte

        For I = 0 To Bytes.Length - 1
            Bytes(I) = CByte("&H" & Mid(HexStr, I * 2 + 1, 2))
        Next

        Return Bytes
    End Function

    ''' <summary>
    ''' ASCIIEncoding turns characters outside 0 to 127 into "?".
    ''' </summary>
    Friend Function StringToBytes(ByVal Str As String) As Byte()
        Dim AsciiEncoding As New System.Text.ASCIIEncoding

        Return AsciiEncoding.GetBytes(Str)
    End Function

    Friend Function BytesToString(ByRef Bytes() As Byte, ByVal Length As Integer, Optional ByVal Start As Integer = 0) As String
        Dim AsciiEncoding As New System.Text.ASCIIEncoding

        Return AsciiEncoding.GetString(Bytes, Start, Length)
    End Function

    Friend Function StringToHexString(ByVal Str As String) As String
        Dim Bytes() As Byte = StringToBytes(Str)

        Return BytesToHexString(Bytes, Bytes.Length)
    End Function
    Friend Function HexStringToString(ByVal HexStr As String) As String
        Dim Bytes() As Byte = HexStringToBytes(HexStr)

        Return BytesToString(Bytes, Bytes.Length)
    End Function

    ''' <summary>
    ''' Reads the number starting at the first digit: "COM12" gives 12 and "a3b4" gives 3.
    ''' Without a digit the result is 0, and a minus sign is dropped.
    ''' </summary>
    Friend Function ExtractNumber(ByVal str As String) As Integer
        Dim I As Integer

        For I = 0 To str.Length - 1
            If str(I) >= "0" And str(I) <= "9" Then Exit For
        Next

        Return Val(Mid(str, I + 1))
    End Function

    ''' <summary>
    ''' Tries FileName as given, then relative to Path, then in this assembly's folder. On
    ''' success FileName is replaced by the full path and the returned reader is on its root
    ''' element. Missing or unopenable files give Nothing.
    ''' </summary>
    Public Function GetXMLReader(ByRef FileName As String, Optional ByVal Path As String = "") As System.Xml.XmlTextReader
        Dim FI As IO.FileInfo
        Dim FS As IO.FileStream
        Dim XmlRd As System.Xml.XmlTextReader

        'FileName can be a full path, a path relative to Path, or a path relative to the folder of this assembly
        Try
            FI = New IO.FileInfo(FileName)
        Catch ex As Exception
            Return Nothing
        End Try
        If Not FI.Exists And Path <> "" Then FI = New IO.FileInfo(Path & "\" & FileName)
        If Not FI.Exists Then FI = New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("raldemex.interface.device.dll", FileName))

        If FI.Exists Then
            FileName = FI.FullName

            Try
                FS = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
                XmlRd = New System.Xml.XmlTextReader(FS)
                XmlRd.XmlResolver = Nothing
                XmlRd.MoveToContent()

                Return XmlRd

            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

End Module
