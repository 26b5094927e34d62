Imports System.Security.Cryptography
Imports System.Text
Imports System.Net
Imports System.IO

''' <summary>
''' The shared methods work as one scheme. GetMachineCode makes the machine code, SaveLicense stores
''' it paired with a registration code in a text file under the user profile, LoadLicense reads the
''' pair back, and IsLicensed checks the stored code with ValidateRegCode.
''' </summary>
Public Class LicenseManager

    ''' <summary>
    ''' 產生註冊碼（可用 MachineCode 與固定密鑰產生），並與 regCode 比對
    ''' </summary>
    Public Shared Function ValidateRegCode(regCode As String, machineCode As String) As Boolean
        ' The expected code is the SHA-256 of the machine code plus a fixed suffix, hex-encoded
        ' and cut to 32 of its 64 characters. The comparison ignores case, so lowercase input also
        ' matches, and a null regCode gives False.
        Using sha As SHA256 = SHA256.Create()
            ' 請自訂你的密鑰(混淆用)
            Dim secretKey As String = machineCode & "-zalnera" ' 可隨便加固定字串
            Dim source As String = secretKey.ToString()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(source)
            Dim hash As Byte() = sha.ComputeHash(bytes)
            ' 取前 32 個十六進位字元並轉大寫
            Dim code As String = BitConverter.ToString(hash).Replace("-", "").Substring(0, 32).ToUpperInvariant()
            Return String.Equals(regCode, code, StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

    ''' <summary>
    ''' Posts both codes as a JSON body. Network or HTTP errors raised by UploadString reach the
    ''' caller.
    ''' </summary>
    Public Shared Sub SendLicenseToServer(machineCode As String, regCode As String)
        Dim url As String = "https://yourserver.com/api/license/validate"

        ' JSON格式
        Dim json As String = $"{{""machineCode"":""{machineCode}"",""regCode"":""{regCode}""}}"

        ' 使用 WebClient 發送請求
        Using client As New System.Net.WebClient()
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            ' POST
            Dim response As String = client.UploadString(url, "POST", json)
        End Using
    End Sub

    Public Shared Sub SaveLicense(machineCode As String, regCode As String)
        Dim licensePath As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
        ".zalnera")
        ' The folder is created on first save. The file is overwritten each time, so only one
        ' machine/code pair is ever kept.
        If Not IO.Directory.Exists(licensePath) Then IO.Directory.CreateDirectory(licensePath)
        Dim licenseFile As String = IO.Path.Combine(licensePath, "license.txt")
        ' Stored as "machineCode|regCode", the layout that LoadLicense splits on.
        File.WriteAllText(licenseFile, machineCode & "|" & regCode)
    End Sub

    Public Shared Function LoadLicense(machineCode As String) As String
        Dim licensePath As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
            ".zalnera")
        Dim licenseFile As String = IO.Path.Combine(licensePath, "license.txt")
        If File.Exists(licenseFile) Then
            Dim alltext = File.ReadAllText(licenseFile)
            Dim split = alltext.Split("|"c)
            ' The code is returned only when the file holds exactly one '|' and the first part
            ' matches the given machine code, ignoring case. A missing file, another machine's
            ' code or malformed content all give an empty string.
            If split.Length = 2 AndAlso split(0).Equals(machineCode, StringComparison.OrdinalIgnoreCase) Then
                Return split(1)
            End If
        End If
        Return String.Empty
    End Function

    Public Shared Function GetMachineCode() As String
        Dim username As String = Environment.UserName
        Dim computerName As String = Environment.MachineName

        ' Combine and hash to make it consistent
        Dim combined As String = $"{username}@{computerName}"
        Using sha As SHA256 = SHA256.Create()
            Dim bytes = Encoding.UTF8.GetBytes(combined)
            Dim hash = sha.ComputeHash(bytes)
            ' 16 hex characters are the first 8 bytes of the hash, in uppercase. The same user on
            ' the same computer always gets the same code.
            Return BitConverter.ToString(hash).Replace("-", "").Substring(0, 16) ' Take first 16 hex characters
        End Using
    End Function

    Public Shared Function IsLicensed(machineCode As String) As Boolean
        Dim localCode As String = LoadLicense(machineCode)
        ' An empty result means there is no stored pair for this machine, so hashing is skipped.
        If String.IsNullOrEmpty(localCode) Then
            Return False
        End If
        Return ValidateRegCode(localCode, machineCode)
    End Function

End Class
