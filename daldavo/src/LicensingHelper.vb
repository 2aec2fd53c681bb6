Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Management



Public Class LicensingHelper

    Dim first As Integer = 1  'what is the earliest year to use for locking a license?
    Dim err As String       'error or other status as a result of the most recent command
    Dim regKeyObj As RegistryKey
    Dim regPath As String = "Software\\Microsoft\\SDP"
    Dim runVal As String       'hold this in memory in case we need it when registry is not available
    Dim vxdNow As Integer = 0   'highest date integer so far
    Dim serNum As String    'the cached serial number for this computer
    Dim mySig As String     'my signature


    ''' <summary>
    ''' Returns the most recent status from the most recent function call.
    ''' </summary>
    ''' <remarks>
    ''' Call this from the createKey or verifyKey functions whenever you encounter
    ''' a problem with those functions to get specifics about the error.
    ''' </remarks>
    Public ReadOnly Property status As String
        Get
            Return err
        End Get
    End Property

    ''' <summary>
    ''' Create a new instance of the licensing class to generate or verify a license key.
    ''' </summary>
    ''' <param name="pfx">First legal year to accept when creating a new key. Do not issue a key if the requested date is BEFORE this year.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pfx As Integer)
        If pfx > first Then
            first = pfx
        End If
        err = ""
        serNum = ""
    End Sub
    ''' <summary>
    ''' Given a string that contains a year, month, and day, return a correctly formatted license key.
    ''' </summary>
    ''' <param name="exp">String that represents the desired license key expiration date in the form YYYY-MM-DD. All values are valid integers.</param>
    ''' <returns>The legal license key that enforces the expiration date. On error, returns a string containing "ERROR". Check the STATUS property for the specific error message.</returns>
    ''' <remarks></remarks>
    Public Function createKey(ByVal exp As String) As String
        Dim i As Integer
        Dim ks() As String
        Dim res As String = "ERROR"
        Dim nc As String = exp
        Dim cks As String
        Dim vx As Integer
        Dim calOk As Boolean
        Dim vn As String
        Dim tryx As Integer
        Dim xy, xm, xd As Integer

        ks = nc.Split(Convert.ToChar("-"))
        cks = getFive()
        If ks.Length < 3 Then Return res
        xy = Convert.ToInt32(ks(0))
        xm = Convert.ToInt32(ks(1))
        xd = Convert.ToInt32(ks(2))
        If xy < 1 Or xm < 1 Or xd < 1 Then Return res
        vx = xy * 385 + xm * 32 - 32 + xd
        first = Convert.ToInt32(Rnd() * 8008) + 1010
        tryx = 0
        vn = vx.ToString + cks + first.ToString + tryx.ToString
        calOk = luhnCheck(vn)
        While Not calOk
            tryx = tryx + 1
            vn = vx.ToString + cks + first.ToString + tryx.ToString
            calOk = luhnCheck(vn)
        End While

        'if we are still here, a good value was computed
        'format the string as a proper key
        tryx = 0
        res = ""
        While tryx < vn.Length
            res = res & vn.Substring(tryx, 1)
            tryx = tryx + 1
            If tryx Mod 4 = 0 And tryx < 16 Then res = res & "-"
        End While

        Return res
    End Function

    ''' <summary>
    ''' Given a valid license, verify that it is indeed a valid license, and if so, return the number of days from now until the license expires.
    ''' </summary>
    ''' <param name="license">String containing the license to be validated. con contain or omit hyphens.</param>
    ''' <returns>If the license has expired, or is otherwise invalid, return 0. Otherwise, return the number of days until it expires as a positive number.</returns>
    ''' <remarks>Issues an error message in the STATUS property if the license is not valid or contains other problems. If the license expires today, it will return 1.</remarks>
    Public Function verifyKey(ByVal license As String) As Integer
        Dim res As Integer = 0
        Dim cleaned As String = license.Replace("-", "")
        Dim dateRes As Integer

        If Not luhnCheck(cleaned) Then
            err = "Invalid License. Please be sure to enter the numbers exactly as they were received."
            Return res
        End If

        If Not hwCheck(cleaned) Then
            err = "Invalid License. Could not validate against this computer."
            Return res
        End If

        dateRes = dateCheck(cleaned)
        Return dateRes
    End Function


    ''' <summary>
    ''' Create a random 16 character string for use as a 128 bit (16 bytes) IV for AES.
    ''' </summary>
    ''' <returns>String containing the new randomized key.</returns>
    ''' <remarks></remarks>
    Public Function createVector() As String
        Dim lp As Integer
        Dim bArray(15) As Byte
        Dim rval, rtick As Integer
        Dim rng As New RNGCryptoServiceProvider
        Dim rbytes(3) As Byte

        For lp = 0 To 15
            rng.GetBytes(rbytes)
            rval = CInt(BitConverter.ToUInt32(rbytes, 0) Mod 122UI) + 2
            If rval < 97 Then
                rtick = rval Mod 10
                bArray(lp) = CByte(rtick + 48)
            Else
                bArray(lp) = CByte(rval)
            End If
        Next

        Return System.Text.Encoding.ASCII.GetString(bArray)
    End Function

    Public Function MbSerialNumber() As String
        Dim cbid As String = ""
        Dim res As String = "none"
        Dim searcher As ManagementObjectSearcher
        Dim obj As ManagementObject

        If serNum.Length > 0 Then Return serNum

        searcher = New ManagementObjectSearcher("select * from Win32_BaseBoard")
        Try
            For Each obj In searcher.Get
                If IsDBNull(obj("SerialNumber")) Then
                Else
                    cbid = cbid + obj("SerialNumber").ToString
                End If
            Next
        Catch ex As Exception

        End Try
        If cbid.Length > 0 Then
            res = cbid.Replace(".", "")
        Else
            res = getWinMachineID()
        End If
        If res.Length < 1 Then res = getWinMachineID()
        If res.IndexOf("BSN12345") > -1 Then
            'known bad chip. make this one better
            Dim winGuid As String = getWinMachineID()
            Dim prefix As String = res.Substring(0, 8)

            If winGuid.Length > 8 Then
                res = prefix + "-" + winGuid.Substring(winGuid.Length - 8)
            Else
                res = prefix + "-" + winGuid
            End If
        End If
        serNum = res
        Return res
    End Function


    ''' <summary>
    ''' Encrypt the most recent date value and store it in the fixed licensing registry location.
    ''' </summary>
    ''' <returns>True if there was nothing to store or the value was written successfully.</returns>
    ''' <remarks>The actual registry location for the licensing class is fixed.</remarks>
    Public Function setUsage() As Boolean
        Dim res As Boolean = True

        If vxdNow > 0 Then
            res = setRegEncrypted("Run", vxdNow.ToString)

        End If
        Return res
    End Function

    ''' <summary>
    ''' Retrieve a string containing the actual value of the requested registry key from a fixed "Licensing" area.
    ''' This functions differently from the standard registry setting to protect against tampering with the licensing data.
    ''' </summary>
    ''' <param name="regKey">String containing the name of the key to retrieve.</param>
    ''' <returns>String containing the value held in the Registry key. Returns "unknown" if unset.</returns>
    ''' <remarks>The actual registry key is not the same as the one returns. When setting or getting a licensing key, only the licensing class knows where it is.
    ''' This keeps the location fixed so that the client or unauthorized user cannot easily uncover or edit the information.
    ''' </remarks>
    Public Function getReg(ByVal regKey As String) As String
        Dim res As String = "unknown"

        If regKey = "Run" And runVal IsNot Nothing Then Return runVal
        Try
            regKeyObj = Registry.CurrentUser.OpenSubKey(regPath, True)
        Catch ex As Exception
            err = ex.Message + vbCrLf + ex.StackTrace
        End Try
        If regKeyObj Is Nothing Then
            Try
                regKeyObj = Registry.CurrentUser.CreateSubKey(regPath)
            Catch ex As Exception
            End Try

        End If
        res = regKeyObj.GetValue(regKey, res).ToString
        regKeyObj.Close()
        If regKey = "Run" Then runVal = res
        Return res
    End Function

    ''' <summary>
    ''' Save a non-encrypted string value to a known key in the default registry location.
    ''' </summary>
    ''' <param name="regKey">String representing the name of the value to be set or retrieved.</param>
    ''' <param name="newVal">String containing new value of this key.</param>
    ''' <returns>True if the registry key was set. False if we have trouble setting or saving it.</returns>
    ''' <remarks>The registry key will be created if it is not already present.
    ''' If you are pulling a secure from a registry key and have encrypted it, be sure to use <see cref="setRegEncrypted">setRegEncrypted</see> instead.
    ''' Bear in mine that if the encrypted value is being stored somewhere else, you may need to change the location with <see cref="regPath">RegPath</see>.
    ''' </remarks>
    Public Function setReg(ByVal regKey As String, ByVal newVal As String) As Boolean
        Dim res As Boolean = False

        'Read the current regkey. Then update or create it.
        regKeyObj = Registry.CurrentUser.OpenSubKey(regPath, True)    'does the key exist?
        If regKeyObj Is Nothing Then
            regKeyObj = Registry.CurrentUser.CreateSubKey(regPath)
        End If
        Try
            regKeyObj.SetValue(regKey, newVal)  'Store the new value
            res = True
        Catch ex As Exception
            err = ex.Message + vbCrLf + ex.StackTrace
        End Try
        regKeyObj.Close()   'Close the key. We should either have updated  it or we have bad data
        Return res
    End Function

    ''' <summary>
    ''' Clear a regsitry key so that we treat it as if it was never set before.
    ''' </summary>
    ''' <param name="regKey">String representing the name of the key to be cleared.</param>
    ''' <returns>True if we cleared it. False if some error happened.</returns>
    ''' <remarks>This function will clear both the encrypted and non-encrypted values associated with this Registry key name.
    ''' If we no longer need this key, we shouldn't need to check either version of it.</remarks>
    Public Function clearReg(ByVal regKey As String) As Boolean
        Dim res As Boolean = False
        regKeyObj = Registry.CurrentUser.OpenSubKey(regPath, True)
        If regKeyObj Is Nothing Then
            'already nothing, we are good
            res = True
        Else
            Try
                regKeyObj.DeleteValue(regKey)
                res = True
                regKeyObj.Close()
            Catch ex As Exception
            End Try
        End If
        Return res
    End Function

    ''' <summary>
    ''' Take a license key and return a human-readable date representing when it expires.
    ''' </summary>
    ''' <param name="lcData">String containing a license key.</param>
    ''' <returns>String containing the month, day and year.</returns>
    ''' <remarks>Does not check the validity of the key. Always use <see cref="verifyKey">VerifyKey</see> before using this function
    ''' to show the LocalRealtime users a date.</remarks>
    Public Function showExpireDate(ByVal lcData As String) As String
        Dim months() As String = {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}
        Dim mo As Integer
        Dim da, yr As Integer
        Dim res As String = ""
        Dim licNow As String = lcData.Replace("-", "")
        Dim tmpNum As Integer
        tmpNum = Convert.ToInt32(licNow.Substring(0, 6))
        yr = Convert.ToInt32(Math.Floor(tmpNum / 385))
        mo = Convert.ToInt32(Math.Floor((tmpNum Mod 385) / 32))
        da = (tmpNum Mod 385) Mod 32

        res = months(mo) + " " + da.ToString + " " + yr.ToString
        Return res

    End Function

    ''' <summary>
    ''' Create a new GUID that is guaranteed to be unique to each new invocation.
    ''' </summary>
    ''' <returns>String containing a unique ID that does not sorting, but has a very low probability of duplication.</returns>
    ''' <remarks>This can be used as an IV for Cryptography or as a new, unique ID.</remarks>
    Public Function createGuid() As String
        Dim guid As String = System.Guid.NewGuid.ToString
        Return guid
    End Function


    ''' <summary>
    ''' Return the cached value of this device's signature. If the signature is not available, create it.
    ''' </summary>
    ''' <remarks>Use with care. This method is designed to be used on the CLIENT side of this software to record the client machine's signature.</remarks>
    Public Function MySignature() As String

        If mySig IsNot Nothing Then Return mySig

        Dim bval As Byte()
        Dim md5 As System.Security.Cryptography.MD5CryptoServiceProvider = New Security.Cryptography.MD5CryptoServiceProvider
        Dim retVAL As String
        Dim toHash() As Byte = System.Text.Encoding.ASCII.GetBytes(MbSerialNumber)
        bval = md5.ComputeHash(toHash)
        retVAL = BitConverter.ToString(bval, 0, bval.Length).Replace("-", "").ToLower
        Return retVAL
    End Function

    ' ----------------------------------------------------------------------
    ' INTERNAL FUNCTION CALLS FROM HERE ON
    ' ----------------------------------------------------------------------

    ''' <summary>
    ''' Internal function that verifies that a correctly formatted string of numbers is mathematically correct.
    ''' </summary>
    ''' <param name="data">String containing the numbers to check.</param>
    ''' <returns>True if this is a valid license key. False if it is not.</returns>
    Private Function luhnCheck(ByVal data As String) As Boolean
        Dim idx As Integer
        Dim res As Boolean = False
        Dim allNull As Boolean
        Dim ldx As Integer
        Dim cval As Integer

        allNull = False
        idx = 0
        ldx = 0
        While idx < data.Length
            If Val(data(idx)) > 0 Then
                allNull = True
                idx = data.Length
            End If
            idx = idx + 1
        End While

        If Not allNull Then Return res
        idx = data.Length
        While idx > 0
            idx = idx - 1
            cval = Val(data(idx))
            ldx = ldx + cval
            If idx Mod 2 = 0 Then
                'this is every other digit. double it.
                If cval > 4 Then    'advanced calc so we can use one loop. '5 becomes 10-9= 1. 
                    ' 6 becomes 12-9 = 3. 7 becomes 14-9=5. 8 becomes 16-9=7. 9 becomes 18-9=9
                    ' deal with any value sum that is 9 or below.
                    ldx = ldx + (cval - 9)
                Else
                    ldx = ldx + cval
                End If
            End If
        End While

        If ldx Mod 10 = 0 Then
            res = True
        End If

        Return res
    End Function

    Private Function dateCheck(ByVal lcData As String) As Integer
        Dim keyOk As Boolean
        Dim nowTime As DateTime
        Dim vxdTest As Integer
        Dim res As Integer = 0
        Dim vx As Integer = Convert.ToInt32(lcData.Substring(0, 6))
        nowTime = DateTime.UtcNow
        vxdTest = nowTime.Year * 385 + nowTime.Month * 32 - 32 + nowTime.Day
        vxdNow = vxdTest

        If vx >= vxdTest Then 'do not allow the codes that have already expired
            res = vx - vxdTest     'we know how many days in the future the license is valid for
            If res < 1 Then res = 1 'let it run through today.
        End If
        keyOk = checkLast(vxdTest)
        If Not keyOk Then
            err = "Detected system tampering."
            res = 0
        End If
        If (err Is Nothing Or err.Length < 1) And res < 1 Then 'if we have no error message already provided by checklast, give us a reason we are licensed off
            err = "LocalRealtime feature disabled."
        End If

        Return res

    End Function

    Private Function hwCheck(ByVal lcData As String) As Boolean
        Dim res As Boolean = False
        Dim cks As String = getFive()

        If lcData.Substring(6, 5) = cks Then
            res = True 'we run on this machine!
        End If

        Return res

    End Function

    Private Function checkLast(ByVal vxDate As Integer) As Boolean
        Dim vl As String
        Dim lxd As Integer
        Dim res As Boolean = False
        vl = getReg("Run")

        If vl = "unknown" Then
            Return True
        End If
        Dim clk As String = doAESDecrypt(vl)
        If clk = "Error" Then 'something tampered with this register. force it to be reset.
            Return True
        End If
        lxd = Convert.ToInt32(clk)

        If lxd <= vxDate Then
            res = True
        End If

        Return res
    End Function

    ''' <summary>
    ''' Internal method to get the Windows machine GUID.
    ''' </summary>
    ''' <returns>String containing the machine GUID, or the processor ID if the GUID cannot be read.</returns>
    ''' <remarks>Does not return the actual serial number of the motherboard chip. Instead, returns the workstation GUID.</remarks>
    Private Function getWinMachineID() As String
        Dim rpath As String = "SOFTWARE\\Microsoft\\Cryptography"
        Dim res As String = CpuId()
        Dim newreg As RegistryKey

        Try
            newreg = Registry.LocalMachine.OpenSubKey(rpath, False)
            If newreg IsNot Nothing Then
                res = newreg.GetValue("MachineGuid").ToString
            End If
            newreg.Close()
        Catch ex As Exception

        End Try

        Return res
    End Function

    ''' <summary>
    ''' Internal function to generate a five digit string from the computer's unique number.
    ''' </summary>
    ''' <returns>String containing five digits. Returns "51423" if the serial number is too short, and pads with digits from it if the serial number holds fewer than five numbers.</returns>
    ''' <remarks>Analyzes only the first five numbers in the serial number. Each number from 0-9 is shifted by five
    ''' then constrained to a range from 0-9. The serial number could be like "1234abc5678" and the result would be 67890.</remarks>
    Private Function getFive() As String
        Dim res As String = "51423"
        Dim cbid As String = MbSerialNumber()
        If cbid.Length < 5 Then Return res
        Dim i, j As Integer
        Dim sv As String = ""
        Dim cv As Integer
        j = 0

        For i = 0 To cbid.Length - 1
            If Char.IsNumber(cbid.Chars(i)) And j < 5 Then
                cv = ((Val(cbid.Chars(i))) + 5) Mod 10
                sv = sv + cv.ToString
                j = j + 1
            End If
        Next
        If j < 5 Then sv = sv + res.Substring(j)    'fill up to five digits from the rest of 51423
        Return sv
    End Function

    Private Function CpuId() As String
        Dim retVal As String = "BFEBFEFF00011089" 'default if no processor ID is found
        Dim cBoard As ManagementObject
        Dim MbSearcher As New ManagementObjectSearcher("select * from Win32_Processor")

        Try
            For Each cBoard In MbSearcher.Get
                If IsDBNull(cBoard("ProcessorID")) Then
                Else
                    Dim cpu As String = cBoard("ProcessorID").ToString
                    If cpu.Length > 0 Then
                        retVal = cpu
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Internal function that touches the registry directly to store an encrypted value.
    ''' </summary>
    ''' <param name="regKey">String containing name of key to store.</param>
    ''' <param name="newVal">Unencrypted string containing the value to encrypt and store.</param>
    ''' <returns>True if the save was successful, False if something went wrong.</returns>
    Private Function setRegEncrypted(ByVal regKey As String, ByVal newVal As String) As Boolean
        Dim res As Boolean = False
        Dim storeStuff As String
        Dim stuff As String = newVal

        'Write the key to registry
        storeStuff = doAESEncrypt(stuff)

        'Read the current regkey. Then update or create it.
        regKeyObj = Registry.CurrentUser.OpenSubKey(regPath, True)    'does the key exist?
        If regKeyObj Is Nothing Then
            regKeyObj = Registry.CurrentUser.CreateSubKey(regPath)
        End If
        Try
            regKeyObj.SetValue(regKey, storeStuff)  'Store the new value
            runVal = storeStuff
            res = True
        Catch ex As Exception
            err = ex.Message + vbCrLf + ex.StackTrace
        End Try

        regKeyObj.Close()   'Close the key. We should either have updated  it or we have bad data
        Return res
    End Function

    Public Function doAESEncrypt(ByVal thing As String, Optional myvect As String = "MyInitVector1234", Optional aeskey As String = "zzzz") As String
        Dim encrypted() As Byte
        Dim myIV() As Byte
        Dim entry As ICryptoTransform
        Dim res As String = "Error"
        Dim mbid As String
        Dim testKey As String
        Dim myAESkey() As Byte


        If thing Is Nothing Then Return res
        If thing.Length < 1 Then Return res
        If myvect.Length < 16 Then Return res

        'get the unique serial number of the computer.
        mbid = MbSerialNumber()
        If aeskey = "zzzz" Then
            If mbid.Length > 15 Then
                'take just the first 16 characters of the string for use as the AES key.
                testKey = mbid.Substring(0, 16)
            Else
                testKey = mbid
            End If
        Else
            testKey = aeskey
        End If
        'setup the initialization vector that is used for two transforms
        myIV = System.Text.Encoding.ASCII.GetBytes(myvect)
        'setup the key that is used for key transforms.
        myAESkey = System.Text.Encoding.UTF8.GetBytes(testKey)
        'these are both necessary for the transform
        'AES supports a lot of bit lengths, but we'll only use certain known values
        'reduce to 128 or 256
        If myAESkey.Length > 32 Then 'any key longer than 32 bytes
            ReDim Preserve myAESkey(31)  'will lop off the end bytes if the key is too long
        ElseIf myAESkey.Length < 32 And myAESkey.Length <> 16 Then
            'any key that is NOT 32 bytes and is NOT 16 bytes
            ReDim Preserve myAESkey(15)
        End If

        'when filling in more data than the original array contained
        'the original array is now bigger. It is zero-padded and the original data remains in place.

        Using AES As New AesCryptoServiceProvider
            AES.Key = myAESkey
            AES.IV = myIV
            entry = AES.CreateEncryptor(AES.Key, AES.IV)

            'this is the key step that actually performs the crypt
            Dim memStream As New IO.MemoryStream
            Using cryptoStream = New CryptoStream(memStream, entry, CryptoStreamMode.Write)
                Using writer = New IO.StreamWriter(cryptoStream)
                    'memStream is filled with the encrypted bytes
                    writer.Write(thing)
                End Using
                'once things write out, this is filled with the bytes
                encrypted = memStream.ToArray
            End Using
        End Using

        'now return the correct string
        res = Convert.ToBase64String(encrypted)
        Return res
    End Function


    Public Function doAESDecrypt(ByVal stuff As String, Optional myvect As String = "MyInitVector1234", Optional aeskey As String = "zzzz") As String
        Dim myEncrypted() As Byte
        Dim AES As AesCryptoServiceProvider
        Dim myIV() As Byte
        Dim mbid As String
        Dim myAESkey() As Byte
        Dim makeIt16 As Boolean
        Dim res As String = "Error"

        If stuff Is Nothing Then Return res
        If stuff.Length < 1 Then Return res
        If myvect.Length < 16 Then Return res
        makeIt16 = True

        'same as above. because we always encrypt, we should always decrypt
        mbid = MbSerialNumber()
        Dim testKey As String
        'the AES key is optional and defaults to the MB ID if needed.
        If aeskey = "zzzz" Then
            testKey = mbid
        Else
            makeIt16 = False
            testKey = aeskey
        End If

        myEncrypted = System.Convert.FromBase64String(stuff)
        myIV = System.Text.Encoding.ASCII.GetBytes(myvect)
        myAESkey = System.Text.Encoding.UTF8.GetBytes(testKey)
        'the default key is sized to 16 bytes, a user defined key to 32 bytes
        If makeIt16 And myAESkey.Length <> 16 Then
            ReDim Preserve myAESkey(15)

        ElseIf Not makeIt16 And myAESkey.Length <> 32 Then
            ReDim Preserve myAESkey(31)
        End If

        'Fortunately, we only need the first 16 characters for the AES key. 

        'when filling in more data than the original array contained
        'the original array is now bigger. It is zero-padded and the original data remains in place.

        AES = New AesCryptoServiceProvider
        Try
            AES.Key = myAESkey
            AES.IV = myIV
            Dim entry As ICryptoTransform = AES.CreateDecryptor(AES.Key, AES.IV)
            'this is the key step that actually performs the crypt
            Using memStream = New IO.MemoryStream(myEncrypted)

                Using cryptoStream = New CryptoStream(memStream, entry, CryptoStreamMode.Read)
                    Using reader = New IO.StreamReader(cryptoStream)
                        res = reader.ReadToEnd
                    End Using
                End Using
            End Using

        Catch ex As Exception
        End Try
        Return res
    End Function
End Class
