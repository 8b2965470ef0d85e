''' <summary>
''' Validates, splits and builds IBAN strings against per-country layouts read from an XML file.
''' IBANDefinitions.ReadDefinitions must run first: it fills the shared country table and the
''' overall minimum and maximum lengths that IBANAnalyzer and IBANCreator consult. AnalyzeIBAN cuts
''' a string into bank, branch and account parts by the country's lengths and checks them with
''' ValidateContents. It then rebuilds the whole IBAN with IBANAlgorithm and compares it to the
''' input. IBANAlgorithm derives the two check digits with the mod 97 scheme, and each kind of
''' failure raises its own exception type.
''' </summary>
Public Class XIBANDefinitionsReadException
	Inherits Exception

	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub
End Class

''' <summary>
''' Raised by AnalyzeIBAN and ValidateContents for a Nothing string, a length outside the loaded
''' bounds, or a length that does not match the country.
''' </summary>
Public Class XIBANInvalidStringException
	Inherits Exception
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub
End Class

''' <summary>
''' Raised by ValidateContents when a position listed in CharPositions holds a digit.
''' </summary>
Public Class XIBANNumericCharacterException
	Inherits Exception
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub
End Class

Public Class XIBANInvalidCountryCodeException
	Inherits Exception
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub
End Class

''' <summary>
''' Raised when a part whose country definition disallows letters is empty or holds anything other
''' than 0 to 9.
''' </summary>
Public Class XIBANNotNumericException
	Inherits Exception
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub
End Class

''' <summary>
''' Raised by AnalyzeIBAN when the rebuilt IBAN differs from the input string.
''' </summary>
Public Class XIBANIncorrectCheckDigitsException
	Inherits Exception
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal msg As String)
		MyBase.New(msg)
	End Sub
End Class

Public Class IBANDefinitions
	''' <summary>
	''' Shared by every caller and keyed by the two-letter country code; Hashtable keys compare
	''' case-sensitively, so lookups need the same case as the XML.
	''' </summary>
	Private Shared _Countries As New Hashtable
	''' <summary>
	''' These start values make AnalyzeIBAN reject everything until definitions load: with maximum 0
	''' any non-empty string is "too long", and an empty one is "too short" against 9999.
	''' </summary>
	Private Shared _MinLength As Integer = 9999
	Private Shared _MaxLength As Integer = 0

	Public Shared ReadOnly Property MaxIBANLength() As Integer
		Get
			Return _MaxLength
		End Get
	End Property

	Public Shared ReadOnly Property MinIBANLength() As Integer
		Get
			Return _MinLength
		End Get
	End Property

	''' <summary>
	''' Replaces the shared table with the countries read from the XML at the given path or URL,
	''' treating every sibling after the first Country element as a country. Any error, including a
	''' duplicate code refused by Hashtable.Add, is rethrown as XIBANDefinitionsReadException
	''' carrying the full original text; countries added before the error remain in the table.
	''' </summary>
	Public Shared Sub ReadDefinitions(ByVal XMLParameters As String)
		Try
			' Reset first so a second call neither merges with nor inherits length bounds from the
			' previous load.
			_Countries = New Hashtable
			_MinLength = 9999
			_MaxLength = 0

			Dim reader As System.Xml.XmlTextReader
			Dim xmlParams As System.Xml.XmlDocument
			reader = New System.Xml.XmlTextReader(XMLParameters)
			' With no resolver, external DTDs or entities are not fetched while reading.
			reader.XmlResolver = Nothing
			reader.WhitespaceHandling = System.Xml.WhitespaceHandling.None

			Try
				reader.MoveToContent()
				reader.Read()

				xmlParams = New System.Xml.XmlDocument
				xmlParams.Load(reader)
			Finally
				reader.Close()
			End Try

			Dim x As System.Xml.XmlElement
			x = xmlParams.DocumentElement.Item("Country")

			Do Until x Is Nothing
				Dim cntry As IBANCountryDef = New IBANCountryDef(x)

				' The 4 covers country code and check digits, so for example 4 + 6 + 8 + 4 must
				' equal an IBANLength of 22.
				If (cntry.BankCodeLength + cntry.BranchCodeLength + cntry.AccountNumberLength + 4) <> cntry.IBANLength Then
					Throw New Exception("Country " & cntry.CountryCode & " has invalid lengths")
				End If

				' The shortest and longest IBAN over all countries feed AnalyzeIBAN's early length
				' check.
				If cntry.IBANLength < _MinLength Then _MinLength = cntry.IBANLength
				If cntry.IBANLength > _MaxLength Then _MaxLength = cntry.IBANLength

				_Countries.Add(cntry.CountryCode, cntry)

				x = x.NextSibling
			Loop
		Catch ex As Exception
			Throw New XIBANDefinitionsReadException(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Returns Nothing for an unknown code, which callers turn into
	''' XIBANInvalidCountryCodeException.
	''' </summary>
	Public Shared Function FindCountryByCode(ByVal countryCode As String) As IBANCountryDef
		Return DirectCast(_Countries(countryCode), IBANCountryDef)
	End Function

	Public Shared Function GetNumberCountries() As Integer
		Return _Countries.Count
	End Function

	''' <summary>
	''' Steps the enumerator index + 1 times, so index 0 gives the first entry. The order is the
	''' Hashtable's internal order, not the XML order. An index of GetNumberCountries or more leaves
	''' the enumerator past the end, and reading Value then throws.
	''' </summary>
	Public Shared Function GetCountry(ByVal index As Integer) As IBANCountryDef
		Dim cntry As IBANCountryDef
		Dim en As IDictionaryEnumerator = _Countries.GetEnumerator()

		en.Reset()
		Dim i As Integer
		For i = 0 To index
			en.MoveNext()
		Next

		cntry = DirectCast(en.Value, IBANCountryDef)

		en = Nothing

		Return cntry
	End Function
End Class

Public Class IBANCreator

	''' <summary>
	''' With ValidateContents False the parts go to the algorithm unchecked. In both cases the
	''' CheckDigits stored in account are ignored and freshly computed.
	''' </summary>
	Public Shared Function CreateIBAN(ByVal account As IBANContents, ByVal ValidateContents As Boolean) As String

		If ValidateContents Then
			Dim cntry As IBANCountryDef = IBANDefinitions.FindCountryByCode(account.CountryCode)

			If cntry Is Nothing Then
				Throw New XIBANInvalidCountryCodeException("Invalid country code " & account.CountryCode)
			End If

			IBANAnalyzer.ValidateContents(account.BankCode, account.BranchCode, account.AccountNumber, cntry)
		End If

		Return IBANAlgorithm.CreateIBAN(account)
	End Function

End Class

''' <summary>
''' Layout of one country's IBAN, filled from one Country XML element by the constructor; the
''' setters allow changes after loading.
''' </summary>
Public Class IBANCountryDef

	Private _CountryCode As String
	Private _CountryName As String
	Private _IBANLength As Integer
	''' <summary>
	''' One-based positions in the full IBAN that must not hold a digit; an empty array means no
	''' such rule.
	''' </summary>
	Private _CharPositions() As Integer = {}
	Private _BankCodeLen As Integer
	Private _BankCodeAllowAlpha As Boolean
	Private _BranchCodeLen As Integer
	Private _BranchCodeAllowAlpha As Boolean
	Private _AccountNumberLen As Integer
	Private _AccountNumberAllowAlpha As Boolean
	Private _Comments As String

	Public Property CountryCode() As String
		Get
			Return _CountryCode
		End Get
		Set(ByVal Value As String)
			_CountryCode = Value
		End Set
	End Property

	Public Property CountryName() As String
		Get
			Return _CountryName
		End Get
		Set(ByVal Value As String)
			_CountryName = Value
		End Set
	End Property

	Public Property IBANLength() As Integer
		Get
			Return _IBANLength
		End Get
		Set(ByVal Value As Integer)
			_IBANLength = Value
		End Set
	End Property

	Public Property BankCodeLength() As Integer
		Get
			Return _BankCodeLen
		End Get
		Set(ByVal Value As Integer)
			_BankCodeLen = Value
		End Set
	End Property

	Public Property BankCodeAlpha() As Boolean
		Get
			Return _BankCodeAllowAlpha
		End Get
		Set(ByVal Value As Boolean)
			_BankCodeAllowAlpha = Value
		End Set
	End Property

	Public Property BranchCodeLength() As Integer
		Get
			Return _BranchCodeLen
		End Get
		Set(ByVal Value As Integer)
			_BranchCodeLen = Value
		End Set
	End Property

	Public Property BranchCodeAlpha() As Boolean
		Get
			Return _BranchCodeAllowAlpha
		End Get
		Set(ByVal Value As Boolean)
			_BranchCodeAllowAlpha = Value
		End Set
	End Property

	Public Property AccountNumberLength() As Integer
		Get
			Return _AccountNumberLen
		End Get
		Set(ByVal Value As Integer)
			_AccountNumberLen = Value
		End Set
	End Property

	Public Property AccountNumberAlpha() As Boolean
		Get
			Return _AccountNumberAllowAlpha
		End Get
		Set(ByVal Value As Boolean)
			_AccountNumberAllowAlpha = Value
		End Set
	End Property

	Public Property Comments() As String
		Get
			Return _Comments
		End Get
		Set(ByVal Value As String)
			_Comments = Value
		End Set
	End Property

	Public Property CharPositions() As Integer()
		Get
			Return _CharPositions
		End Get
		Set(ByVal Value() As Integer)
			_CharPositions = Value
		End Set
	End Property

	''' <summary>
	''' Each child element is matched by its upper-cased name, so element names match in any case,
	''' while attribute names (value, length, allowChars) must match exactly. Unknown elements are
	''' ignored. A missing attribute throws NullReferenceException, and a failed conversion throws
	''' too, which ReadDefinitions wraps.
	''' </summary>
	Public Sub New(ByVal x As System.Xml.XmlNode)
		Dim j As Integer
		For j = 0 To x.ChildNodes.Count - 1
			If (x.ChildNodes(j).NodeType = Xml.XmlNodeType.Element) Then
				Dim name As String
				name = x.ChildNodes(j).Name.ToUpper

				Select Case name
					Case "COUNTRYCODE"
						Me._CountryCode = x.ChildNodes(j).Attributes("value").Value

					Case "COUNTRYNAME"
						Me._CountryName = x.ChildNodes(j).Attributes("value").Value

					Case "IBANLENGTH"
						Me._IBANLength = Convert.ToInt32(x.ChildNodes(j).Attributes("value").Value)

					Case "CHARPOSITIONS"
						Dim strPos As String, i As Integer
						strPos = x.ChildNodes(j).Attributes("value").Value
						Dim coll() As String
						' A comma list such as "5,6" gives {5, 6}, with the array growing by one
						' per item; an empty value leaves the array empty.
						If strPos <> "" Then
							coll = strPos.Split(","c)
							For i = 0 To coll.GetUpperBound(0)
								ReDim Preserve Me._CharPositions(i)
								Me._CharPositions(i) = Convert.ToInt32(coll(i))
							Next

						End If

					Case "BANKCODE"
						Me._BankCodeLen = Convert.ToInt32(x.ChildNodes(j).Attributes("length").Value)
						' Convert.ToBoolean needs the text True or False, in any case.
						Me._BankCodeAllowAlpha = Convert.ToBoolean(x.ChildNodes(j).Attributes("allowChars").Value)

					Case "BRANCHCODE"
						Me._BranchCodeLen = Convert.ToInt32(x.ChildNodes(j).Attributes("length").Value)
						Me._BranchCodeAllowAlpha = Convert.ToBoolean(x.ChildNodes(j).Attributes("allowChars").Value)

					Case "ACCOUNTNUMBER"
						Me._AccountNumberLen = Convert.ToInt32(x.ChildNodes(j).Attributes("length").Value)
						Me._AccountNumberAllowAlpha = Convert.ToBoolean(x.ChildNodes(j).Attributes("allowChars").Value)

					Case "COMMENTS"
						Me._Comments = x.ChildNodes(j).Attributes("value").Value

				End Select


			End If
		Next

	End Sub

	''' <summary>
	''' Returns the highest index, not a count: -1 when no positions are set, 1 for two.
	''' </summary>
	Public Function CharPositionsNum() As Integer
		Return Me._CharPositions.GetUpperBound(0)
	End Function

End Class

''' <summary>
''' Holds the five IBAN fields as plain strings; only CheckDigits can change after construction.
''' </summary>
Public Class IBANContents
	Private _CountryCode As String
	Private _CheckDigits As String
	Private _BankCode As String
	Private _BranchCode As String
	Private _AccountNumber As String

	Public ReadOnly Property CountryCode() As String
		Get
			Return _CountryCode
		End Get
	End Property

	Public Property CheckDigits() As String
		Get
			Return _CheckDigits
		End Get
		Set(ByVal Value As String)
			_CheckDigits = Value
		End Set
	End Property

	Public ReadOnly Property BankCode() As String
		Get
			Return _BankCode
		End Get
	End Property

	Public ReadOnly Property BranchCode() As String
		Get
			Return _BranchCode
		End Get
	End Property

	Public ReadOnly Property AccountNumber() As String
		Get
			Return _AccountNumber
		End Get
	End Property

	Public Sub New(ByVal CountryCode As String, ByVal CheckDigits As String, ByVal BankCode As String, ByVal BranchCode As String, ByVal AccountNumber As String)

		Me._CountryCode = CountryCode
		Me._CheckDigits = CheckDigits
		Me._BankCode = BankCode
		Me._BranchCode = BranchCode
		Me._AccountNumber = AccountNumber

	End Sub

	Public Function Compare(ByVal Account As IBANContents) As Boolean
		' VB string = treats Nothing and "" as equal, and And evaluates every comparison even
		' after one fails.
		Return (Me.BankCode = Account.BankCode And Me.BranchCode = Account.BranchCode And Me.AccountNumber = Account.AccountNumber And Me.CountryCode = Account.CountryCode And Me.CheckDigits = Account.CheckDigits)
	End Function

	Public Shared Function Compare(ByVal Account1 As IBANContents, ByVal Account2 As IBANContents) As Boolean
		Return Account1.Compare(Account2)
	End Function

	Public Function Copy() As IBANContents
		Return New IBANContents(Me.CountryCode, Me.CheckDigits, Me.BankCode, Me.BranchCode, Me.AccountNumber)
	End Function

	Public Shared Function Copy(ByVal Account As IBANContents) As IBANContents
		Return New IBANContents(Account.CountryCode, Account.CheckDigits, Account.BankCode, Account.BranchCode, Account.AccountNumber)
	End Function

	''' <summary>
	''' CheckDigits is not recomputed here, so the text is only a valid IBAN if the stored digits
	''' were.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Me.CountryCode + Me.CheckDigits + Me.BankCode + Me.BranchCode + Me.AccountNumber
	End Function

End Class

Public Class IBANAnalyzer

	''' <summary>
	''' The overall bounds are checked before Substring(0, 2), and the exact country length before
	''' the parts are cut, so every Substring below stays inside the string. Example: with bank 4,
	''' branch 0 and account 10, the bank is zero-based characters 4 to 7, the branch is skipped,
	''' and the account is 8 to 17.
	''' </summary>
	Public Shared Function AnalyzeIBAN(ByVal IBANStr As String) As IBANContents
		If IBANStr Is Nothing Then Throw New XIBANInvalidStringException("IBAN string is null")
		If IBANStr.Length > IBANDefinitions.MaxIBANLength Then Throw New XIBANInvalidStringException("IBAN string too long")
		If IBANStr.Length < IBANDefinitions.MinIBANLength Then Throw New XIBANInvalidStringException("IBAN string too short")

		Dim countryCode As String = ""
		Dim chkd As String = ""
		Dim bank As String = ""
		Dim branch As String = ""
		Dim acct As String = ""

		'find country from the first two characters
		countryCode = IBANStr.Substring(0, 2)
		Dim cntry As IBANCountryDef = IBANDefinitions.FindCountryByCode(countryCode)

		If cntry Is Nothing Then Throw New XIBANInvalidCountryCodeException("Invalid country code " & countryCode)
		If (cntry.IBANLength <> IBANStr.Length) Then Throw New XIBANInvalidStringException("Incorrect length for country " & countryCode)

		' Taken as given here; they are checked only through the rebuild below.
		chkd = IBANStr.Substring(2, 2)

		Dim pos As Integer = 4

		If (cntry.BankCodeLength <> 0) Then
			bank = IBANStr.Substring(pos, cntry.BankCodeLength)
			pos += cntry.BankCodeLength
		End If

		If (cntry.BranchCodeLength <> 0) Then
			branch = IBANStr.Substring(pos, cntry.BranchCodeLength)
			pos += cntry.BranchCodeLength
		End If

		If (cntry.AccountNumberLength <> 0) Then _
		acct = IBANStr.Substring(pos, cntry.AccountNumberLength)

		ValidateContents(bank, branch, acct, cntry)

		' The check digits are verified by rebuilding the whole IBAN and comparing strings.
		If IBANAlgorithm.CreateIBAN(countryCode, bank, branch, acct) <> IBANStr Then Throw New XIBANIncorrectCheckDigitsException("Incorrect check digits")

		Return New IBANContents(countryCode, chkd, bank, branch, acct)

	End Function

	''' <summary>
	''' Shared by AnalyzeIBAN and IBANCreator. A part with length 0 in the definition skips the
	''' digit test, and Len treats Nothing as 0, so Nothing passes for it. The digit tests run
	''' before the length test, so a part that is both short and non-numeric reports
	''' XIBANNotNumericException.
	''' </summary>
	Public Shared Sub ValidateContents(ByVal bankCode As String, ByVal branchCode As String, ByVal accountNumber As String, ByVal Country As IBANCountryDef)
		If (Country.BankCodeLength > 0) Then
			If Not Country.BankCodeAlpha Then
				' A part that allows no letters must hold the digits 0 to 9 alone, and at least one.
				If bankCode = "" OrElse bankCode Like "*[!0-9]*" Then Throw New XIBANNotNumericException("Bank code is not numeric")
			End If
		End If

		If (Country.BranchCodeLength > 0) Then
			If Not Country.BranchCodeAlpha Then
				If branchCode = "" OrElse branchCode Like "*[!0-9]*" Then Throw New XIBANNotNumericException("Branch code is not numeric")
			End If
		End If

		If (Country.AccountNumberLength > 0) Then
			If Not Country.AccountNumberAlpha Then
				If accountNumber = "" OrElse accountNumber Like "*[!0-9]*" Then Throw New XIBANNotNumericException("Account number is not numeric")
			End If
		End If

		' Each part must have the country's length, so the IBAN does and the positions below lie in it.
		If Len(bankCode) <> Country.BankCodeLength OrElse Len(branchCode) <> Country.BranchCodeLength OrElse Len(accountNumber) <> Country.AccountNumberLength Then Throw New XIBANInvalidStringException("Incorrect length for country " & Country.CountryCode)

		Dim chkStr As String
		' The XXXX prefix shifts each part to its IBAN offset, so a CharPositions value indexes
		' this string directly; position 5 checks chkStr(4), the first bank character, while
		' positions 1 to 4 hit X and pass.
		chkStr = "XXXX" + bankCode + branchCode + accountNumber

		If Country.CharPositionsNum >= 0 Then
			Dim i As Integer
			For i = 0 To Country.CharPositions.GetUpperBound(0)
				' Char.IsDigit counts any Unicode decimal digit, a wider set than the 0 to 9 test
				' above.
				If Char.IsDigit(chkStr, Country.CharPositions(i) - 1) Then Throw New XIBANNumericCharacterException("Expected alphanumeric character, found numeric at position " & Country.CharPositions(i).ToString)
			Next
		End If

	End Sub

End Class

Public Class IBANAlgorithm

	'calculate the IBAN for account defined by parameters
	Public Shared Function CreateIBAN(ByVal CountryCode As String, ByVal BankCode As String, ByVal BranchCode As String, ByVal AccountNumber As String) As String

		Dim str As String
		' Country code and "00" move behind the parts, with "00" in place of the check digits.
		' Example: parts "12A" and country "XY" give "12AXY00", which the loop turns into
		' "1210333400".
		str = BankCode + BranchCode + AccountNumber + CountryCode + "00"

		Dim ibanstr As String = String.Empty
		Dim i As Integer
		For i = 0 To str.Length - 1
			If (IsNumeric(str.Substring(i, 1))) Then
				ibanstr += str.Substring(i, 1)
			Else
				' Letters map from 10 to 35 in either case: A (code 65) becomes "10", Z becomes "35".
				ibanstr += Convert.ToString(Asc(UCase(str.Substring(i, 1))) - 55).PadLeft(2, "0"c)
			End If
		Next

		'get the MOD(97,10) result of the numeric ibanstr
		str = IBANAlgorithm.MOD_97_10(ibanstr)

		' Returns the country code, the two check digits, then the parts exactly as passed, so
		' letter case in the parts is kept.
		Return (CountryCode + str + BankCode + BranchCode + AccountNumber)

	End Function

	Public Shared Function CreateIBAN(ByVal Account As IBANContents) As String
		Return IBANAlgorithm.CreateIBAN(Account.CountryCode, Account.BankCode, Account.BranchCode, Account.AccountNumber)
	End Function

	'calculates the MOD(97, 10) check digits of a number string
	Private Shared Function MOD_97_10(ByVal s As String) As String
		' Needs at least 9 digits, or Substring throws. The number is reduced piecewise: first 9
		' digits, then the remainder's two digits plus up to 7 more, so no chunk exceeds 9 digits
		' and each fits in Int32. Example: 20 digits go as 9, then 2 + 7, then 2 + 4.
		Dim current As String = s.Substring(0, 9)
		Dim rest As String = s.Substring(current.Length)

		Dim value As Integer = Convert.ToInt32(current)
		Dim remainder As Integer = value Mod 97

		While Not rest = ""
			If (Len(rest) > 7) Then
				current = Convert.ToString(remainder).PadLeft(2, "0"c) + rest.Substring(0, 7)
				rest = rest.Substring(7)
			Else
				current = Convert.ToString(remainder).PadLeft(2, "0"c) + rest
				rest = ""
			End If
			value = Convert.ToInt32(current)
			remainder = value Mod 97
		End While

		' A remainder of 0 to 96 gives 02 to 98, and the pad turns 98 - 95 = 3 into "03". The same
		' reduction over the finished IBAN then yields remainder 1.
		Return Convert.ToString(98 - remainder).PadLeft(2, "0"c)

	End Function

End Class
