Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Public Class Util

    ''' <summary>
    ''' With Auto, the Unicode form of the Win32 function is used on current Windows.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (
       ByVal lpAppName As String,
       ByVal lpKeyName As String,
       ByVal lpDefault As String,
       ByVal lpReturnedString As StringBuilder,
       ByVal nSize As Integer,
       ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' All the SJIS helpers measure and cut strings in bytes of code page 932.
    ''' </summary>
    Private Shared SJIS As Text.Encoding = Text.Encoding.GetEncoding(932)

    ''' <summary>
    ''' Returns the bytes from start through start+length-1. The loop steps from start (assumed to
    ''' be a character boundary), moving 2 past lead bytes 0x81–0x9F and 0xE0–0xFC and 1 otherwise.
    ''' If a lead byte sits exactly on the last position, it becomes a space: for bytes L1 T1 L2 T2
    ''' with length 3, the result is the first character plus " ".
    ''' </summary>
    Public Shared Function SubStrSJIS(ByVal input As String, ByVal start As Integer, ByVal length As Integer) As String
        Dim bytes As Byte() = SJIS.GetBytes(input)
        Dim last As Integer = start
        Do While last < start + length - 1
            last += If((bytes(last) >= &H81 AndAlso bytes(last) <= &H9F) OrElse (bytes(last) >= &HE0 AndAlso bytes(last) <= &HFC), 2, 1)
        Loop
        If last > start + length - 1 OrElse (bytes(start + length - 1) < &H81 OrElse bytes(start + length - 1) > &H9F) AndAlso
            (bytes(start + length - 1) < &HE0 OrElse bytes(start + length - 1) > &HFC) Then
        Else
            bytes(start + length - 1) = 32
        End If

        Return SJIS.GetString(bytes, start, length)
    End Function

    ''' <summary>
    ''' Pads with spaces or truncates to a byte length. "ab" with length 5 gives "ab   ", and two
    ''' double-byte characters with length 3 give the first character plus a space.
    ''' </summary>
    Public Shared Function PadRightSJIS(ByVal input As String, ByVal length As Integer) As String
        Dim len = LenBSJIS(input)
        If length < len Then
            Return SubStrSJIS(input, 0, length)
        End If
        Return input + New String(" "c, length - len)
    End Function

    Public Shared Function LenBSJIS(ByVal input As String) As Integer
        Return SJIS.GetByteCount(input)
    End Function
    ''' <summary>
    ''' Both values are evaluated before the call, as with any arguments.
    ''' </summary>
    Public Shared Function IIf(Of T)(ByVal exp As Boolean, ByVal truepart As T, ByVal falsepart As T) As T
        If exp Then
            Return truepart
        End If
        Return falsepart
    End Function

    ''' <summary>
    ''' Returns the first IPv4 address of the host, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetIPAddress() As IPAddress
        Dim entry = Dns.GetHostEntry(Dns.GetHostName())
        For i = 0 To entry.AddressList.Length - 1
            If entry.AddressList(i).AddressFamily = AddressFamily.InterNetwork Then
                Return entry.AddressList(i)
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetIPAddressString() As String
        Dim ip = GetIPAddress()
        If ip Is Nothing Then
            Return New String(" "c, 12)
        End If
        Dim bytes = ip.GetAddressBytes()
        Return String.Format("{0:000}{1:000}{2:000}{3:000}", bytes(0), bytes(1), bytes(2), bytes(3))
    End Function

    ''' <summary>
    ''' 環境設定ファイルの読み込み
    ''' </summary>
    ''' <param name="Section">セクションID</param>
    ''' <param name="KEY">キーID</param>
    ''' <param name="ININame">環境ファイル名</param>
    ''' <returns>
    ''' 検索結果
    ''' </returns>
    Public Shared Function GetINIValue(ByRef Section As String, ByRef KEY As String, ByRef ININame As String) As String
        ' Returns "Failure" when the key or file is missing (passed as the API default) or when
        ' the call throws. Values are limited to the 511-character buffer.
        Try
            Dim output As StringBuilder = New StringBuilder("" & Chr(0), 511)

            GetPrivateProfileString(Section, KEY, "Failure", output, 511, ININame)
            GetINIValue = output.ToString
        Catch ex As Exception
            GetINIValue = "Failure"
        End Try


    End Function
End Class
