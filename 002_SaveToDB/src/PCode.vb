Imports System.Security.Cryptography

''' <summary>
''' Parse Product Code
''' </summary>
''' <remarks>
''' My Base32 implementation removes:
''' Most ambiguous letter (O)
''' Digits with ambiguous letters (0 and 1)
''' And to get clearer codes also these letters:
''' I, U, Z, S, L
''' You thereby get only consonants with as little curves as possible.
''' </remarks>
Friend Class PCode
    ' Base32 characters without easily confuseable chars and without vowels (smaller risk of rude words ;)

#Region "Properties"
    ''' <summary>
    ''' After dashes are removed, the code is laid out as 2 chars product, 7 chars Key1, 7 chars
    ''' Key2 and 2 chars CRC, 18 chars in total.
    ''' </summary>
    Private _Product As Byte
    Private _Key1 As UInt32
    Private _Key2 As UInt32
    ''' <summary>
    ''' Two base-24 characters reach at most 575 (24*24-1). A value above 255 overflows the Byte and
    ''' the code is rejected.
    ''' </summary>
    Private _CRC As Byte

    ''' <summary>
    ''' This is set once in the constructor. VerifyCode refuses every code whose CRC check failed.
    ''' </summary>
    Private _IsCrcOk As Boolean

    ''' <summary>
    ''' Parse Product Code
    ''' </summary>
    ''' <param name="value">Code to be evaluated.</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal value As String)
        ' Parse the Product Code
        _IsCrcOk = ParseCode(value)
    End Sub

    Friend ReadOnly Property IsCrcOk() As Boolean
        Get
            Return _IsCrcOk
        End Get
    End Property
    Friend ReadOnly Property Product() As Byte
        Get
            Return _Product
        End Get
    End Property
    ''' <summary>
    ''' Only Key1 is exposed. Key2 is used only for the hash check in VerifyCode.
    ''' </summary>
    Friend ReadOnly Property Key() As UInt32
        Get
            Return _Key1
        End Get
    End Property
#End Region

    ' Divide the code into parts, then convert to Dec and fit into a Product and Keys then CRC
#Region "ParseCode"
    ''' <summary>
    ''' Parse code from string to separate Product and Key values from string.
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns>True if the CRC of the code is correct.</returns>
    Private Function ParseCode(ByVal code As String) As Boolean
        ' Validate input
        If String.IsNullOrEmpty(Trim(code)) Then Return False

        ' Remove dash
        code = code.Replace("-", "")

        ' Check that code have correct length (incorrect length means directly invalid CRC)
        If code.Length <> 18 Then Return False

        ' Catch conversion errors if base32 and store values
        Try
            ' -------[ Convert and fit into Product and ID then CRC ]------
            ' 1. 2 chars - License Type "ID"
            _Product = Base32ToDec(code.Substring(0, 2))
            ' 2. 7 chars - Key
            _Key1 = Base32ToDec(code.Substring(2, 7))
            ' 3. Another 7 chars - Key
            _Key2 = Base32ToDec(code.Substring(9, 7))
            ' 4. 2 chars - CRC
            _CRC = Base32ToDec(code.Substring(16, 2))

            ' -------------------[ Return result ]------------------------------
            ' If CRC bytes are the still same as before then Product Code was correct!
            Return _CRC = CalcCRC(code)
            ' ------------------------------------------------------------------
        Catch ex As ArgumentException
            ' Failed to convert code to Dec (i.e. incorrect base32 input)
            Return False
        Catch ex As OverflowException
            ' Failed to fit result into the variable size
            Return False
        Catch ex As NullReferenceException
            ' Failed to parse the code into CRC, Product and Key
            Return False
        End Try
    End Function
#End Region

#Region "Verify"
    ''' <summary>
    ''' This is just used for testing verification of key. To verify the actual key 
    ''' it is required that the public key is in the application, e.g. use RSA.
    ''' But since the tool is free it is not necessary to have a license key for it.
    ''' </summary>
    ''' <returns>True if the key could be validated</returns>
    Friend Function VerifyCode() As Boolean
        ' Verify CRC first and return result
        If Not _IsCrcOk Then Return False

        ' Split Key into four bytes
        Dim Data As Byte() = BitConverter.GetBytes(_Key1)
        ' Make room for product byte
        ReDim Preserve Data(4)
        ' Add product byte
        Data(4) = _Product

        ' Initialize provider for SHA1 shortcode
        Dim SHA As New SHA1CryptoServiceProvider
        ' The hash input is Key1's four bytes followed by the product byte. The SHA-1 hash is 20
        ' bytes, and the four bytes starting at index 1 are read as a UInt32 that must equal Key2.
        Try
            ' Get 4-byte part of shortcode from byte 1 in hash 
            Dim Sha4 = BitConverter.ToUInt32(SHA.ComputeHash(Data), 1)
            ' verify that the shortcode is correct and return result
            Return (Sha4 = _Key2)
        Finally
            ' Cleanup SHA
            SHA.Dispose()
        End Try
    End Function
#End Region

    'Calculate CRC for string
#Region "CalcCRC"
    ''' <summary>
    ''' This XORs each position with the previous positions. 
    ''' Changing even a single digit in the code gives an invalid code.
    ''' 
    ''' If this CRC is not kept as 1 byte but e.g. expanded to 4 bytes 
    ''' then the CRC would be used for increased security.
    ''' </summary>
    ''' <param name="value">String to be hashed</param>
    ''' <returns>Hash of a string</returns>
    ''' <remarks>Assumes ASCII.</remarks>
    Private Shared Function CalcCRC(ByVal value As String) As Byte
        ' This starts at 0, so a Nothing input gives a CRC of 0.
        Dim ReturnValue As Byte

        ' The last two characters are the stored CRC and are excluded. Dashes are dropped, so
        ' dashed and undashed forms give the same CRC.
        If value IsNot Nothing Then
            ' Split string into bytes and exclude CRC part and dash
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(value.Substring(0, value.Length - 2).Replace("-", ""))

            'Simple XOR
            For i = 0 To bytes.Length - 1
                ' Each of the 16 remaining ASCII bytes is folded into a single byte.
                ReturnValue = ReturnValue Xor bytes(i)
            Next
        End If

        Return ReturnValue
    End Function
#End Region

    'Base32 to Decimal
#Region "Base32ToDec"
    ''' <summary>
    ''' Convert Product code into Dec from Base32 based on my 24-digit alphabet.
    ''' </summary>
    ''' <param name="value">Product code to be converted from Base32 to Dec.</param>
    ''' <returns>Dec value for sent in Base32 value.</returns>
    Private Shared Function Base32ToDec(ByVal value As String) As UInt32
        ' There are 24 characters, so this is base 24 despite the name.
        Dim Base32Chars As String = "2346789BCDFGHJKMPQRTVWXY"
        Dim returnValue As UInt32 = 0
        ' The multiplication is overflow-checked, so a 7-char value above UInt32.MaxValue (24^7 is
        ' about 4.59 billion) throws OverflowException, which ParseCode turns into False. Example:
        ' "34" gives 1*24+2 = 26.
        For i = 0 To value.Length - 1
            ' Value is shifted to the left
            returnValue = CUInt(returnValue * Base32Chars.Length)
            ' New char value is placed on the right; a char outside the alphabet is not a digit
            Dim digit As Integer = Base32Chars.IndexOf(value.Chars(i))
            If digit < 0 Then Throw New ArgumentException("Not a product code character.", NameOf(value))
            returnValue += CUInt(digit)
        Next

        Return returnValue
    End Function
#End Region
End Class
