' Wraps a native PKI library with Declare statements and VB helper functions that turn its
' fixed-buffer calling style into ordinary .NET strings and arrays. Most helpers use the same
' two-step sequence: a first call with a zero-length buffer returns the size needed, the helper
' allocates a string of spaces or a byte array of that size, and a second call fills it. The
' result is then usually trimmed to the length that second call reports. pkiGetLastError and
' pkiErrorLookup turn the library's error state or a numeric error code into text. The module also
' holds three loosely typed globals and the option constants passed as nOptions or mode arguments.
Option Strict Off
Option Explicit On


Module basCrPKI

    ''' <summary>
    ''' These have no As clause, so under Option Strict Off each is an Object and can hold any
    ''' value. As Public module fields they are shared by every part of the program that reads or
    ''' assigns them.
    ''' </summary>
    Public gSerie, gFolio, gEmisor


    ''' <summary>
    ''' None of these Declare statements names Ansi, Unicode or Auto, so VB.NET marshals String
    ''' arguments as Ansi code-page text. Output strings must be pre-filled to the capacity passed
    ''' in the matching length argument before the library writes into them.
    ''' </summary>
    Public Declare Function CMS_MakeEnvData Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strFileIn As String, ByVal strCertList As String, ByVal strSeed As String, ByVal nSeedLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_MakeEnvDataFromString Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strDataIn As String, ByVal strCertList As String, ByVal strSeed As String, ByVal nSeedLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_ReadEnvData Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strFileIn As String, ByVal strCertFile As String, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_ReadEnvDataToString Lib "diCrPKI.dll" (ByVal strDataOut As String, ByVal nDataLen As Integer, ByVal strFileIn As String, ByVal strCertFile As String, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_MakeSigData Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strFileIn As String, ByVal strCertList As String, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_MakeSigDataFromString Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strDataIn As String, ByVal strCertList As String, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_MakeDetachedSig Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strHexDigest As String, ByVal strCertList As String, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_ReadSigData Lib "diCrPKI.dll" (ByVal strFileOut As String, ByVal strFileIn As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_ReadSigDataToString Lib "diCrPKI.dll" (ByVal strDataOut As String, ByVal nDataLen As Integer, ByVal strFileIn As String, ByVal nOptions As Integer) As Integer
    Public Declare Function CMS_GetSigDataDigest Lib "diCrPKI.dll" (ByVal strHexDigest As String, ByVal nHexDigestLen As Integer, ByVal strFileIn As String, ByVal strCertFile As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_MakeKeys Lib "diCrPKI.dll" (ByVal strPubKeyFile As String, ByVal strPvkKeyFile As String, ByVal nBits As Integer, ByVal nExpFermat As Integer, ByVal nTests As Integer, ByVal nCount As Integer, ByVal strPassword As String, ByVal strSeed As String, ByVal nSeedLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_ReadEncPrivateKey Lib "diCrPKI.dll" (ByVal strPrivateKey As String, ByVal nKeyMaxLen As Integer, ByVal strEpkFileName As String, ByVal strPassword As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_ReadPrivateKeyInfo Lib "diCrPKI.dll" (ByVal strPrivateKey As String, ByVal nKeyMaxLen As Integer, ByVal strPriFileName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_ReadPublicKey Lib "diCrPKI.dll" (ByVal strPublicKey As String, ByVal nKeyMaxLen As Integer, ByVal strKeyFileName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_SavePublicKey Lib "diCrPKI.dll" (ByVal strOutputFile As String, ByVal strPublicKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_GetPublicKeyFromCert Lib "diCrPKI.dll" (ByVal strPublicKey As String, ByVal nKeyMaxLen As Integer, ByVal strCertFileName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_SaveEncPrivateKey Lib "diCrPKI.dll" (ByVal strOutputFile As String, ByVal strPrivateKey As String, ByVal nCount As Integer, ByVal strPassword As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_SavePrivateKeyInfo Lib "diCrPKI.dll" (ByVal strOutputFile As String, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_GetPrivateKeyFromPFX Lib "diCrPKI.dll" (ByVal strOutputFile As String, ByVal strPfxFile As String, ByVal nOptions As Integer) As Integer
    ''' <summary>
    ''' Byte buffers are declared ByRef As Byte, so callers pass the first element of an array, such
    ''' as abData(0). This hands the library the address of the whole array, and the separate length
    ''' argument tells it how many bytes it may use.
    ''' </summary>
    Public Declare Function RSA_RawPublic Lib "diCrPKI.dll" (ByRef abData As Byte, ByVal nDataLen As Integer, ByVal strPublicKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_RawPrivate Lib "diCrPKI.dll" (ByRef abData As Byte, ByVal nDataLen As Integer, ByVal strPrivateKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_KeyBits Lib "diCrPKI.dll" (ByVal strKey As String) As Integer
    Public Declare Function RSA_KeyBytes Lib "diCrPKI.dll" (ByVal strKey As String) As Integer
    Public Declare Function RSA_ToXMLString Lib "diCrPKI.dll" (ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal strKeyString As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_FromXMLString Lib "diCrPKI.dll" (ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal strXmlString As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_EncodeMsg Lib "diCrPKI.dll" (ByRef abOutput As Byte, ByVal nOutputLen As Integer, ByRef abMessage As Byte, ByVal nMsgLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_DecodeMsg Lib "diCrPKI.dll" (ByRef abOutput As Byte, ByVal nOutputLen As Integer, ByRef abInput As Byte, ByVal nInputLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function RSA_CheckKey Lib "diCrPKI.dll" (ByVal strKey As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_MakeCertSelf Lib "diCrPKI.dll" (ByVal strNewCertFile As String, ByVal strEPKFile As String, ByVal nCertNum As Integer, ByVal nYearsValid As Integer, ByVal strDistName As String, ByVal strEmail As String, ByVal KeyUsageFlags As Integer, ByVal strPassword As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_MakeCert Lib "diCrPKI.dll" (ByVal strNewCertFile As String, ByVal strIssuerCertFile As String, ByVal strSubjectPubKeyFile As String, ByVal strIssuerPvkInfoFile As String, ByVal nCertNum As Integer, ByVal nYearsValid As Integer, ByVal strDistName As String, ByVal strEmail As String, ByVal KeyUsageFlags As Integer, ByVal strPassword As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertRequest Lib "diCrPKI.dll" (ByVal strReqFile As String, ByVal strEPKFile As String, ByVal strDistName As String, ByVal strReserved As String, ByVal strPassword As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_VerifyCert Lib "diCrPKI.dll" (ByVal strCertToVerify As String, ByVal strIssuerCert As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertThumb Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strHexHash As String, ByVal nHexHashLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertIsValidNow Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertIssuedOn Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertExpiresOn Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertSerialNumber Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertIssuerName Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal strDelim As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_CertSubjectName Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal strDelim As String, ByVal nOptions As Integer) As Integer
    Public Declare Function X509_HashIssuerAndSN Lib "diCrPKI.dll" (ByVal strCertFile As String, ByVal strOutput As String, ByVal nOutputLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function PFX_MakeFile Lib "diCrPKI.dll" (ByVal strOutputFile As String, ByVal strCertFile As String, ByVal strKeyFile As String, ByVal strPassword As String, ByVal strFriendlyName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function PFX_VerifySig Lib "diCrPKI.dll" (ByVal strFileName As String, ByVal strPassword As String, ByVal nOptions As Integer) As Integer
    Public Declare Function TDEA_BytesMode Lib "diCrPKI.dll" (ByRef aResult As Byte, ByRef aData As Byte, ByVal nDataLen As Integer, ByRef aKey As Byte, ByVal bEncrypt As Boolean, ByVal sMode As String, ByRef aInitV As Byte) As Integer
    Public Declare Function TDEA_HexMode Lib "diCrPKI.dll" (ByVal sOutput As String, ByVal sInput As String, ByVal sHexKey As String, ByVal bEncrypt As Boolean, ByVal sMode As String, ByVal sHexIV As String) As Integer
    Public Declare Function TDEA_B64Mode Lib "diCrPKI.dll" (ByVal sOutput As String, ByVal sInput As String, ByVal sKey64 As String, ByVal bEncrypt As Boolean, ByVal sMode As String, ByVal sIV64 As String) As Integer
    Public Declare Function TDEA_File Lib "diCrPKI.dll" (ByVal sFileOut As String, ByVal sFileIn As String, ByRef aKey As Byte, ByVal bEncrypt As Boolean, ByVal sMode As String, ByRef aInitV As Byte) As Integer
    Public Declare Function CNV_HexStrFromBytes Lib "diCrPKI.dll" (ByVal strHex As String, ByVal nHexStrLen As Integer, ByRef abData As Byte, ByVal nDataLen As Integer) As Integer
    Public Declare Function CNV_BytesFromHexStr Lib "diCrPKI.dll" (ByRef abData As Byte, ByVal nDataLen As Integer, ByVal strHex As String) As Integer
    Public Declare Function CNV_HexFilter Lib "diCrPKI.dll" (ByVal strOutput As String, ByVal strInput As String, ByVal nStrLen As Integer) As Integer
    Public Declare Function CNV_B64StrFromBytes Lib "diCrPKI.dll" (ByVal strB64 As String, ByVal nB64StrLen As Integer, ByRef abData As Byte, ByVal nDataLen As Integer) As Integer
    Public Declare Function CNV_BytesFromB64Str Lib "diCrPKI.dll" (ByRef abData As Byte, ByVal nDataLen As Integer, ByVal strB64 As String) As Integer
    Public Declare Function CNV_B64Filter Lib "diCrPKI.dll" (ByVal strOutput As String, ByVal strInput As String, ByVal nStrLen As Integer) As Integer
    Public Declare Function HASH_HexFromBytes Lib "diCrPKI.dll" (ByVal strHexDigest As String, ByVal nLenHex As Integer, ByRef abMessage As Byte, ByVal nMsgLen As Integer, ByVal nOptions As Integer) As Integer
    ''' <summary>
    ''' The Alias binds this name to the same export as HASH_HexFromBytes but declares the message
    ''' as a String. Text can therefore be hashed without first building a byte array, with nMsgLen
    ''' giving the length to hash.
    ''' </summary>
    Public Declare Function HASH_HexFromString Lib "diCrPKI.dll" Alias "HASH_HexFromBytes" (ByVal strHexDigest As String, ByVal nLenHex As Integer, ByVal strMessage As String, ByVal nMsgLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function HASH_HexFromFile Lib "diCrPKI.dll" (ByVal strHexDigest As String, ByVal nLenHex As Integer, ByVal strFileName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function HASH_Bytes Lib "diCrPKI.dll" (ByRef abDigest As Byte, ByVal nDigLen As Integer, ByRef abMessage As Byte, ByVal nMsgLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function HASH_File Lib "diCrPKI.dll" (ByRef abDigest As Byte, ByVal nDigLen As Integer, ByVal strFileName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function RNG_Bytes Lib "diCrPKI.dll" (ByRef abData As Byte, ByVal nDataLen As Integer, ByVal strSeed As String, ByVal nSeedLen As Integer) As Integer
    ''' <summary>
    ''' This is the same entry point as RNG_Bytes, declared with a String buffer so the output lands
    ''' in a pre-sized string instead of a byte array.
    ''' </summary>
    Public Declare Function RNG_String Lib "diCrPKI.dll" Alias "RNG_Bytes" (ByVal strData As String, ByVal nDataLen As Integer, ByVal strSeed As String, ByVal nSeedLen As Integer) As Integer
    ''' <summary>
    ''' Both error functions write into a caller-supplied string of the given capacity and return
    ''' the number of characters written, which the wrappers pkiGetLastError and pkiErrorLookup rely
    ''' on for trimming.
    ''' </summary>
    Public Declare Function PKI_LastError Lib "diCrPKI.dll" (ByVal strErrMsg As String, ByVal nMaxMsgLen As Integer) As Integer
    Public Declare Function PKI_ErrorCode Lib "diCrPKI.dll" () As Integer
    Public Declare Function PKI_ErrorLookup Lib "diCrPKI.dll" (ByVal strErrMsg As String, ByVal nMaxMsgLen As Integer, ByVal nErrorCode As Integer) As Integer
    Public Declare Function PKI_PowerUpTests Lib "diCrPKI.dll" (ByVal nOptions As Integer) As Integer
    ''' <summary>
    ''' nMajor and nMinor are ByRef, so the library writes the two numbers back into the caller's
    ''' variables.
    ''' </summary>
    Public Declare Function PKI_Version Lib "diCrPKI.dll" (ByRef nMajor As Integer, ByRef nMinor As Integer) As Integer
    Public Declare Function PKI_LicenceType Lib "diCrPKI.dll" (ByVal nReserved As Integer) As Integer
    Public Declare Function PKI_CompileTime Lib "diCrPKI.dll" (ByVal strCompiledOn As String, ByVal nStrLen As Integer) As Integer
    Public Declare Function PKI_ModuleName Lib "diCrPKI.dll" (ByVal strModuleName As String, ByVal nStrLen As Integer, ByVal nOptions As Integer) As Integer
    Public Declare Function PWD_Prompt Lib "diCrPKI.dll" (ByVal strPassword As String, ByVal nPwdLen As Integer, ByVal strCaption As String) As Integer
    Public Declare Function PWD_PromptEx Lib "diCrPKI.dll" (ByVal strPassword As String, ByVal nPwdLen As Integer, ByVal strCaption As String, ByVal strPrompt As String, ByVal nOptions As Integer) As Integer
    Public Declare Function WIPE_File Lib "diCrPKI.dll" (ByVal strFileName As String, ByVal nOptions As Integer) As Integer
    Public Declare Function WIPE_Data Lib "diCrPKI.dll" (ByRef abData As Byte, ByVal nBytes As Integer) As Integer
    ''' <summary>
    ''' Both aliases bind to the WIPE_Data export. WIPE_String lets a String buffer be passed for
    ''' overwriting, which pwdPrompt uses on its working buffer.
    ''' </summary>
    Public Declare Function WIPE_Bytes Lib "diCrPKI.dll" Alias "WIPE_Data" (ByRef abData As Byte, ByVal nBytes As Integer) As Integer
    Public Declare Function WIPE_String Lib "diCrPKI.dll" Alias "WIPE_Data" (ByVal strData As String, ByVal nStrLen As Integer) As Integer


#Region "==== Conversion ===="
    ' Convert binary bytes to Hexidecimal string
    Public Function cnvHexStrFromBytes(ByRef abData() As Byte) As String
        ' With an output length of 0, the sizing call returns the number of hex characters needed,
        ' two per byte, so a 3-byte input gives 6. A result of zero or less yields an empty
        ' string. Otherwise a space-filled buffer of that size is filled by the second call and
        ' cut to the length it returns.
        Dim nDataLen, nResult As Integer
        Dim strHex, strHex2 As String
        nDataLen = abData.Length
        nResult = CNV_HexStrFromBytes(strHex, 0, abData(0), nDataLen)
        If nResult <= 0 Then
            cnvHexStrFromBytes = String.Empty
        Else
            strHex2 = New String(" ", nResult)
            nResult = CNV_HexStrFromBytes(strHex2, nResult, abData(0), nDataLen)
            cnvHexStrFromBytes = strHex2.Substring(0, nResult)
        End If
    End Function

    ''' <summary>
    ''' This uses the same two-call sizing as cnvHexStrFromBytes, but the text is first turned into
    ''' bytes with Encoding.Default. The hex therefore depends on the default encoding of the
    ''' platform and machine running the code.
    ''' </summary>
    Public Function cnvHexStrFromString(ByRef strData As String) As String
        Dim abData() As Byte
        Dim nDataLen As Integer, nResult As Integer
        Dim strHex As String, strHex2 As String
        ' Empty input returns at once, before any byte array or library call is needed.
        If strData.Length = 0 Then
            cnvHexStrFromString = String.Empty
        Else
            abData = System.Text.Encoding.Default.GetBytes(strData)
            nDataLen = abData.Length
            nResult = CNV_HexStrFromBytes(strHex, 0, abData(0), nDataLen)
            If nResult <= 0 Then
                cnvHexStrFromString = String.Empty
            Else
                strHex2 = New String(" ", nResult)
                nResult = CNV_HexStrFromBytes(strHex2, nResult, abData(0), nDataLen)
                cnvHexStrFromString = strHex2.Substring(0, nResult)
            End If
        End If
    End Function

    ' Convert hexidecimal string to binary byte array
    Public Function cnvBytesFromHexStr(ByRef strHex As String) As System.Array
        Dim abData() As Byte
        Dim argabData_0 As Byte
        Dim arrTmpData As System.Array
        Dim nOutputBytes As Integer = 0

        ' The first call passes a single dummy byte with length 0, so the library only reports how
        ' many bytes the hex decodes to. For "0A1B" that is 2, giving abData indices 0 to 1.
        argabData_0 = 0
        nOutputBytes = CNV_BytesFromHexStr(argabData_0, 0, strHex)
        If nOutputBytes > 0 Then
            ReDim abData(nOutputBytes - 1)
            ' The second call reports the bytes actually written. ReDim Preserve trims the array
            ' to that count before it is copied into a System.Array of Byte for the caller.
            nOutputBytes = CNV_BytesFromHexStr(abData(0), nOutputBytes, strHex)
            ReDim Preserve abData(nOutputBytes - 1)
            arrTmpData = Array.CreateInstance(GetType(Byte), nOutputBytes)
            Array.Copy(abData, arrTmpData, nOutputBytes)
        End If
        ' When the sizing call returns zero or less, arrTmpData is never assigned, so the caller
        ' receives Nothing rather than an empty array.
        cnvBytesFromHexStr = arrTmpData
    End Function

    ' Convert hexidecimal string to another allowing only a-f and A-F
    Public Function cnvHexFilter(ByRef strHex As String) As String
        Dim nPos As Integer
        ' The output buffer is sized to the input length, on the basis that filtering only drops
        ' characters. The library returns how many characters it kept, and Left cuts the buffer to
        ' that count: 4 kept from a 5-character input leaves 4.
        Dim tmpH = New String(" ", Len(strHex))

        nPos = CNV_HexFilter(tmpH, strHex, Len(strHex))
        tmpH = Left(tmpH, nPos)
        cnvHexFilter = tmpH
    End Function


    ' Convert byte array to Base-64 string without any other characters
    Public Function cnvB64StrFromBytes(ByRef abData() As Byte) As String
        ' This calls the .NET Convert class directly instead of CNV_B64StrFromBytes, so no sizing
        ' call is needed, and the output has no line breaks.
        Dim b64 As String = System.Convert.ToBase64String(abData)
        Return b64
    End Function


    ' Convert Base-64 string to array of binary bytes
    Public Function cnvBytesFromB64Str(ByRef strB64 As String) As System.Array
        ' Convert.FromBase64String throws a FormatException on malformed input instead of
        ' returning an error code. The decoded bytes are then copied into a System.Array so the
        ' return type matches cnvBytesFromHexStr.
        Dim abData() As Byte = System.Convert.FromBase64String(strB64)
        Dim arrTmpData As Array
        arrTmpData = Array.CreateInstance(GetType(Byte), abData.Length)
        Array.Copy(abData, arrTmpData, abData.Length)
        cnvBytesFromB64Str = arrTmpData
    End Function

    ' Convert Base-64 string to another allowing only a-z, A-Z, 0-9, + and =
    Public Function cnvB64Filter(ByRef strB64 As String) As String
        Dim nPos As Integer
        ' This follows the same pattern as cnvHexFilter: the buffer is sized to the input, the
        ' library returns the kept count, and Left trims to it.
        Dim tmp64 = New String(" ", Len(strB64))
        nPos = CNV_B64Filter(tmp64, strB64, Len(strB64))
        tmp64 = Left(tmp64, nPos)
        cnvB64Filter = tmp64
    End Function

#End Region

#Region "Shared functions"
    Public Function pkiGetLastError() As String
        ' The 511-character buffer is the capacity given to PKI_LastError. Its return value is the
        ' length actually written, which Substring uses to drop the unused trailing spaces.
        Dim nBuf = 511
        Dim strError = New String(" ", nBuf)
        nBuf = PKI_LastError(strError, nBuf)
        strError = strError.Substring(0, nBuf)
        pkiGetLastError = strError
    End Function

    Public Function pkiErrorLookup(ByVal nErrCode As Integer) As String
        ' This fetches the text for a numeric code, for example one from PKI_ErrorCode, into a
        ' 127-character buffer and trims it with Left to the returned length.
        Dim nBuf = 127
        Dim strError = New String(" ", nBuf)
        nBuf = PKI_ErrorLookup(strError, nBuf, nErrCode)
        strError = Left(strError, nBuf)
        pkiErrorLookup = strError
    End Function

    Public Function pwdPrompt(Optional ByRef sCaption As String = "") As String
        ' The prompt may write up to 255 characters and returns the length entered. A negative
        ' result skips both the copy and the wipe. When nBuf is zero or less, the function returns
        ' Nothing.
        Dim nBuf = 255
        Dim strPwd = New String(" ", nBuf)
        nBuf = PWD_Prompt(strPwd, nBuf, sCaption)
        If nBuf >= 0 Then
            If nBuf > 0 Then pwdPrompt = strPwd.Substring(0, nBuf)
            ' The wipe runs after Substring has already taken the password, so the returned string
            ' is not affected by it.
            WIPE_String(strPwd, nBuf)
        End If
    End Function

    Public Function rsaReadPrivateKey(ByRef strEPKFile As String, ByRef strPassword As String) As String
        Dim nKeyLen, nResult As Integer
        Dim strTmpKey As String = ""
        ' In the query call, an empty string with length 0 makes the library return the key
        ' string's length, and a result of zero or less becomes an empty result. The function's
        ' own return variable then serves as the space-filled buffer for the second call. The key
        ' is returned as written, without trimming to nResult.
        nKeyLen = RSA_ReadEncPrivateKey(strTmpKey, 0, strEPKFile, strPassword, 0)
        If nKeyLen <= 0 Then
            rsaReadPrivateKey = String.Empty
        Else
            rsaReadPrivateKey = New String(" ", nKeyLen)
            nResult = RSA_ReadEncPrivateKey(rsaReadPrivateKey, nKeyLen, strEPKFile, strPassword, 0)
        End If
    End Function

    Public Function rsaReadPublicKey(ByRef strKeyFile As String) As String
        Dim nKeyLen, nResult As Integer
        Dim strTmpKey As String = ""
        ' This uses the same query-then-fill sequence as rsaReadPrivateKey, with no password
        ' argument. It also returns the filled buffer untrimmed.
        nKeyLen = RSA_ReadPublicKey(strTmpKey, 0, strKeyFile, 0)
        If nKeyLen <= 0 Then
            rsaReadPublicKey = String.Empty
        Else
            rsaReadPublicKey = New String(" ", nKeyLen)
            nResult = RSA_ReadPublicKey(rsaReadPublicKey, nKeyLen, strKeyFile, 0)
        End If
    End Function

    Public Function rsaReadPrivateKeyInfo(ByVal strKeyFile As String) As String
        Dim nKeyLen, nResult As Integer
        Dim strTmpKey As String
        Dim strPrivateKey As String = ""

        ' Here the empty strPrivateKey is used only for the sizing call, and strTmpKey is the
        ' buffer that gets filled and returned. Unlike rsaReadPrivateKey, no password is passed.
        nKeyLen = RSA_ReadPrivateKeyInfo(strPrivateKey, 0, strKeyFile, 0)
        If nKeyLen <= 0 Then
            rsaReadPrivateKeyInfo = String.Empty
        Else
            strTmpKey = New String(" ", nKeyLen)
            nResult = RSA_ReadPrivateKeyInfo(strTmpKey, nKeyLen, strKeyFile, 0)
            rsaReadPrivateKeyInfo = strTmpKey
        End If
    End Function

    Public Function rsaGetPublicKeyFromCert(ByVal strCertFile As String) As String
        Dim nKeyLen, nResult As Integer
        Dim strTmpKey As String = ""
        ' This reads the key from a certificate file with the same two calls. A first call
        ' returning zero or less gives an empty string, and no second call is made.
        nKeyLen = RSA_GetPublicKeyFromCert(strTmpKey, 0, strCertFile, 0)
        If nKeyLen <= 0 Then
            rsaGetPublicKeyFromCert = String.Empty
        Else
            rsaGetPublicKeyFromCert = New String(" ", nKeyLen)
            nResult = RSA_GetPublicKeyFromCert(rsaGetPublicKeyFromCert, nKeyLen, strCertFile, 0)
        End If
    End Function

#End Region

    ' Some symbolic constants

    ' Hash output length
    Public Const PKI_MAX_HASH_LEN As Long = 40
    ''' <summary>
    ''' 40 hex characters is twice 20 bytes, one pair per byte, so these two sizes describe the same
    ''' largest digest in text and binary form.
    ''' </summary>
    Public Const PKI_MAX_HASH_BYTES As Long = 20

    ' Modes for encrypt or decrypt
    Public Const PKI_DIR_ENCRYPT As Integer = &HFFFFFFFF
    ''' <summary>
    ''' &amp;HFFFFFFFF in an Integer is -1 with all bits set, which is also the numeric value of VB
    ''' True. Decrypt is 0, matching False.
    ''' </summary>
    Public Const PKI_DIR_DECRYPT As Integer = &H0

    ' Default mode for most PrivateKeyInfo and ExportPkcs12() functions
    Public Const PKI_DEFAULT As Integer = &H0

    ' Signature algorithms
    Public Const PKI_SIG_SHA1RSA As Integer = &H0
    ''' <summary>
    ''' The signature algorithm values are consecutive selectors 0 to 2 rather than bit flags, so
    ''' only one can be chosen. They occupy the low bits, leaving the higher bits for the separate
    ''' flag constants.
    ''' </summary>
    Public Const PKI_SIG_MD5RSA As Integer = &H1
    Public Const PKI_SIG_MD2RSA As Integer = &H2

    ' PBE algorithms for encrypting PKCS12
    Public Const PKI_PBE_SHA1_3DES As Integer = &H0
    ''' <summary>
    ''' These are consecutive selector values, one per scheme, so they pick a single scheme and
    ''' cannot be combined with each other.
    ''' </summary>
    Public Const PKI_PBE_MD5_DES As Integer = &H1
    Public Const PKI_PBE_MD2_DES As Integer = &H2
    Public Const PKI_PBE_SHA_DES As Integer = &H3
    Public Const PKI_PBES2_3DES As Integer = &H4

    ' Hash algorithms
    Public Const PKI_HASH_SHA1 As Integer = &H0
    ''' <summary>
    ''' Hash selectors sit in the low bits and the text-mode option in bit 16. For example,
    ''' PKI_HASH_MD5 Or PKI_HASH_MODE_TEXT gives &amp;H10001 as nOptions.
    ''' </summary>
    Public Const PKI_HASH_MD5 As Integer = &H1
    Public Const PKI_HASH_MD2 As Integer = &H2

    ' option to hash text file in text mode ignoring CRLFs
    Public Const PKI_HASH_MODE_TEXT As Integer = &H10000
    Public Const PKI_KEYGEN_INDICATE As Integer = &H10
    Public Const PKI_KEY_NODELAY As Integer = &H20
    ''' <summary>
    ''' Several flags reuse the same bit. PKI_HASH_MODE_TEXT, PKI_KEY_FORMAT_PEM,
    ''' PKI_X509_FORMAT_PEM and PKI_CMS_FORMAT_BASE64 are all &amp;H10000, and PKI_KEY_FORMAT_SSL
    ''' equals PKI_X509_FORMAT_BIN. The meaning of a flag therefore depends on which function
    ''' receives it, and the constant name is the only guide to which group is meant.
    ''' </summary>
    Public Const PKI_KEY_FORMAT_PEM As Integer = &H10000
    Public Const PKI_KEY_FORMAT_SSL As Integer = &H20000
    Public Const PKI_X509_FORMAT_PEM As Integer = &H10000
    Public Const PKI_X509_FORMAT_BIN As Integer = &H20000
    Public Const PKI_X509_REQ_KLUDGE As Integer = &H100000
    ''' <summary>
    ''' The X.509 options from &amp;H100000 to &amp;H8000000 each use a separate bit, so they can be
    ''' Or-ed together and with a format flag.
    ''' </summary>
    Public Const PKI_X509_NO_BASIC As Integer = &H2000000
    Public Const PKI_X509_CA_TRUE As Integer = &H4000000
    Public Const PKI_X509_VERSION1 As Integer = &H8000000

    ' PKCS7 SignedData and EnvelopedData flags
    Public Const PKI_CMS_FORMAT_BASE64 As Integer = &H10000
    ''' <summary>
    ''' The CMS flags are distinct single bits: PKI_CMS_EXCLUDE_CERTS Or PKI_CMS_ADD_SIGNTIME is
    ''' &amp;H1100. That value can still take PKI_CMS_FORMAT_BASE64 in bit 16.
    ''' </summary>
    Public Const PKI_CMS_EXCLUDE_CERTS As Integer = &H100
    Public Const PKI_CMS_EXCLUDE_DATA As Integer = &H200
    Public Const PKI_CMS_INCLUDE_ATTRS As Integer = &H800
    Public Const PKI_CMS_ADD_SIGNTIME As Integer = &H1000
    Public Const PKI_CMS_ADD_SMIMECAP As Integer = &H2000

    ''' <summary>
    ''' &amp;H10 is also the value of PKI_KEYGEN_INDICATE, PKI_XML_EXCLPRIVATE and PKI_EME_OAEP, so
    ''' only the receiving function gives it meaning.
    ''' </summary>
    Public Const PKI_PFX_NO_PRIVKEY As Integer = &H10

    ''' <summary>
    ''' The XML options are single bits, so for instance PKI_XML_RSAKEYVALUE Or PKI_XML_EXCLPRIVATE
    ''' is &amp;H11.
    ''' </summary>
    Public Const PKI_XML_RSAKEYVALUE As Integer = &H1
    Public Const PKI_XML_EXCLPRIVATE As Integer = &H10
    Public Const PKI_XML_HEXBINARY As Integer = &H100

    ''' <summary>
    ''' PKI_EME_DEFAULT is 0, so an nOptions of 0 selects it. The other encoding options are
    ''' separate bits, with the two digest options at &amp;H1000 and &amp;H2000.
    ''' </summary>
    Public Const PKI_EME_DEFAULT As Integer = &H0
    Public Const PKI_EME_OAEP As Integer = &H10
    Public Const PKI_EMSIG_DEFAULT As Integer = &H20
    Public Const PKI_EMSIG_DIGESTONLY As Integer = &H1000
    Public Const PKI_EMSIG_DIGINFO As Integer = &H2000

    ' Exponents used in key generation
    Public Const PKI_RSAEXP_EQ_3 As Integer = &H0
    ''' <summary>
    ''' These are selector indices in the range 0 to 4, passed as nExpFermat to RSA_MakeKeys, not
    ''' the exponent values themselves. Asking for 65537 means passing 4.
    ''' </summary>
    Public Const PKI_RSAEXP_EQ_5 As Integer = &H1
    Public Const PKI_RSAEXP_EQ_17 As Integer = &H2
    Public Const PKI_RSAEXP_EQ_257 As Integer = &H3
    Public Const PKI_RSAEXP_EQ_65537 As Integer = &H4

    ' Bit flags for X.509 certs key usage
    Public Const PKI_X509_KEYUSAGE_DIGITALSIGNATURE As Integer = &H1
    ''' <summary>
    ''' The key-usage flags are powers of two that are Or-ed into the KeyUsageFlags argument of
    ''' X509_MakeCert or X509_MakeCertSelf. For example, DIGITALSIGNATURE Or KEYENCIPHERMENT is
    ''' &amp;H5.
    ''' </summary>
    Public Const PKI_X509_KEYUSAGE_NONREPUDIATION As Integer = &H2
    Public Const PKI_X509_KEYUSAGE_KEYENCIPHERMENT As Integer = &H4
    Public Const PKI_X509_KEYUSAGE_DATAENCIPHERMENT As Integer = &H8
    Public Const PKI_X509_KEYUSAGE_KEYAGREEMENT As Integer = &H10
    Public Const PKI_X509_KEYUSAGE_KEYCERTSIGN As Integer = &H20
    Public Const PKI_X509_KEYUSAGE_CRLSIGN As Integer = &H40
    Public Const PKI_X509_KEYUSAGE_ENCIPHERONLY As Integer = &H80
    Public Const PKI_X509_KEYUSAGE_DECIPHERONLY As Integer = &H100

End Module
