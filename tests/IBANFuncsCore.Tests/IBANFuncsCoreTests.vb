' The library keeps its definitions in shared state, so the tests run one at a time and each loads what it needs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class IBANFuncsCoreTests

	''' <summary>
	''' Reloads the shipped definitions, because they live in shared state and the test before may
	''' have left another set loaded.
	''' </summary>
	Private Shared Sub LoadShipped()
		IBANDefinitions.ReadDefinitions(IO.Path.Combine(AppContext.BaseDirectory, "IBANDefinitions.xml"))
	End Sub

	' Loads a definitions file of the given countries, each "code,IBAN length,bank code length", with no branch code and a 10-digit account number.
	Private Shared Sub LoadCountries(ParamArray countries() As String)
		' The temporary file is deleted in the Finally block whether ReadDefinitions returns or
		' throws, so a refused file is removed as well.
		Dim path As String = IO.Path.GetTempFileName()
		Try
			Dim xml As String = "<IBANDefinitions><Countries>"
			For Each c As String In countries
				Dim f() As String = c.Split(","c)
				' Each country gets an empty CharPositions, a zero-length branch code and a
				' 10-digit account number, so "DE,22,8" holds together: 4 + 8 + 0 + 10 = 22.
				xml &= "<Country><CountryCode value=""" & f(0) & """/><IBANLength value=""" & f(1) & """/><CharPositions value=""""/>" &
					"<BankCode length=""" & f(2) & """ allowChars=""false""/><BranchCode length=""0"" allowChars=""false""/>" &
					"<AccountNumber length=""10"" allowChars=""false""/></Country>"
			Next
			IO.File.WriteAllText(path, xml & "</Countries></IBANDefinitions>")
			IBANDefinitions.ReadDefinitions(path)
		Finally
			IO.File.Delete(path)
		End Try
	End Sub

	<Fact>
	Public Sub ReadsShippedDefinitions()
		LoadShipped()

		' The shipped file is expected to hold 10 countries, whose shortest IBAN is 15 characters
		' and longest 27.
		Assert.Equal(10, IBANDefinitions.GetNumberCountries())
		Assert.Equal(15, IBANDefinitions.MinIBANLength)
		Assert.Equal(27, IBANDefinitions.MaxIBANLength)
		Dim gb As IBANCountryDef = IBANDefinitions.FindCountryByCode("GB")
		Assert.Equal("United Kingdom", gb.CountryName)
		' These are 1-based positions of the letters NWBK in GB29NWBK60161331926819, which matches
		' the refusal at position 8 in the theory below.
		Assert.Equal({5, 6, 7, 8}, gb.CharPositions)
		Assert.True(gb.BankCodeAlpha)
		Assert.Null(IBANDefinitions.FindCountryByCode("XX"))
		' The order GetCountry returns is not asserted, so the codes are sorted before the
		' comparison.
		Dim codes As New List(Of String)
		For i As Integer = 0 To 9
			codes.Add(IBANDefinitions.GetCountry(i).CountryCode)
		Next
		codes.Sort()
		Assert.Equal({"AT", "BE", "CH", "DE", "ES", "FR", "GB", "IT", "NL", "NO"}, codes)
	End Sub

	<Fact>
	Public Sub RefusesBadDefinitions()
		Assert.Throws(Of XIBANDefinitionsReadException)(Sub() IBANDefinitions.ReadDefinitions(IO.Path.Combine(AppContext.BaseDirectory, "missing.xml")))
		' Here 4 + 8 + 0 + 10 = 22 does not match the stated length of 21, and the file is
		' expected to be refused.
		Assert.Throws(Of XIBANDefinitionsReadException)(Sub() LoadCountries("DE,21,8"))
		' A country code listed twice is expected to be refused.
		Assert.Throws(Of XIBANDefinitionsReadException)(Sub() LoadCountries("DE,22,8", "DE,22,8"))
	End Sub

	<Fact>
	Public Sub ReloadForgetsEarlierLengthBounds()
		LoadShipped()
		' After this reload, the bounds come only from BE (16) and DE (22), not from the shipped
		' 15 and 27.
		LoadCountries("DE,22,8", "BE,16,2")

		Assert.Equal(2, IBANDefinitions.GetNumberCountries())
		Assert.Equal(16, IBANDefinitions.MinIBANLength)
		Assert.Equal(22, IBANDefinitions.MaxIBANLength)
	End Sub

	<Fact>
	Public Sub AnalyzesGoodIBAN()
		LoadShipped()

		Dim parts As IBANContents = IBANAnalyzer.AnalyzeIBAN("GB29NWBK60161331926819")

		Assert.True(parts.Compare(New IBANContents("GB", "29", "NWBK", "601613", "31926819")))
	End Sub

	''' <summary>
	''' The cases cover null, 14 characters (under 15), 28 characters (over 27) and an unknown
	''' country. They also cover 21 characters against DE's 22, a letter in a numeric bank code, a
	''' digit where a letter is required, and check digits of 00.
	''' </summary>
	<Theory>
	<InlineData(Nothing, GetType(XIBANInvalidStringException), "IBAN string is null")>
	<InlineData("NO938601111794", GetType(XIBANInvalidStringException), "IBAN string too short")>
	<InlineData("FR1420041010050500013M026061", GetType(XIBANInvalidStringException), "IBAN string too long")>
	<InlineData("XX89370400440532013000", GetType(XIBANInvalidCountryCodeException), "Invalid country code XX")>
	<InlineData("DE8937040044053201300", GetType(XIBANInvalidStringException), "Incorrect length for country DE")>
	<InlineData("DE533704E0440532013000", GetType(XIBANNotNumericException), "Bank code is not numeric")>
	<InlineData("GB29NWB160161331926819", GetType(XIBANNumericCharacterException), "Expected alphanumeric character, found numeric at position 8")>
	<InlineData("DE00370400440532013000", GetType(XIBANIncorrectCheckDigitsException), "Incorrect check digits")>
	Public Sub AnalyzeRefusesBadIBAN(iban As String, refusal As Type, message As String)
		LoadShipped()

		Dim ex As Exception = Assert.Throws(refusal, Function() IBANAnalyzer.AnalyzeIBAN(iban))

		Assert.Equal(message, ex.Message)
	End Sub

	<Theory>
	<InlineData("+210", "0418", "450200051332", "Bank code is not numeric")>
	<InlineData("2100", "", "450200051332", "Branch code is not numeric")>
	<InlineData("2100", "0418", "4502000513E2", "Account number is not numeric")>
	Public Sub ValidateContentsRefusesNonDigits(bank As String, branch As String, account As String, message As String)
		LoadShipped()
		Dim cntry As IBANCountryDef = IBANDefinitions.FindCountryByCode("ES")

		' The valid parts must pass without an exception before each bad variant is tried. The
		' empty branch case shows that an empty part counts as not numeric for ES.
		IBANAnalyzer.ValidateContents("2100", "0418", "450200051332", cntry)
		Dim ex As Exception = Assert.Throws(Of XIBANNotNumericException)(Sub() IBANAnalyzer.ValidateContents(bank, branch, account, cntry))

		Assert.Equal(message, ex.Message)
	End Sub

	<Fact>
	Public Sub CreatesIBAN()
		LoadShipped()

		Assert.Equal("DE89370400440532013000", IBANAlgorithm.CreateIBAN("DE", "37040044", "", "0532013000"))
		' The "00" passed in is replaced by the computed check digits 29.
		Assert.Equal("GB29NWBK60161331926819", IBANCreator.CreateIBAN(New IBANContents("GB", "00", "NWBK", "601613", "31926819"), True))
		' With False, the letter in the bank code is not checked and the IBAN is still built, with
		' check digits 53.
		Assert.Equal("DE533704E0440532013000", IBANCreator.CreateIBAN(New IBANContents("DE", "00", "3704E044", "", "0532013000"), False))
		Assert.Throws(Of XIBANInvalidCountryCodeException)(Function() IBANCreator.CreateIBAN(New IBANContents("XX", "00", "3704", "", "0532013000"), True))
		' A 7-digit bank code makes 4 + 7 + 0 + 10 = 21 characters, one short of DE's 22.
		Dim ex As Exception = Assert.Throws(Of XIBANInvalidStringException)(Function() IBANCreator.CreateIBAN(New IBANContents("DE", "00", "3704004", "", "0532013000"), True))
		Assert.Equal("Incorrect length for country DE", ex.Message)
	End Sub

	<Fact>
	Public Sub ComparesCopiesAndPrintsContents()
		Dim account As New IBANContents("GB", "29", "NWBK", "601613", "31926819")
		Dim copy As IBANContents = account.Copy()

		Assert.True(IBANContents.Compare(account, copy))
		Assert.True(account.Compare(IBANContents.Copy(account)))
		' Changing the copy must not change the original, so the two no longer compare equal.
		copy.CheckDigits = "30"
		Assert.False(account.Compare(copy))
		Assert.Equal("GB29NWBK60161331926819", account.ToString())
	End Sub

	<Fact>
	Public Sub ExamplePrintsPartsOrRefusal()
		Dim output As New IO.StringWriter
		' Console.Out is swapped for a StringWriter to capture what Main prints, and it is
		' restored in Finally even if Main throws.
		Dim console As IO.TextWriter = System.Console.Out
		System.Console.SetOut(output)
		Try
			Example.Program.Main({"IT60X0542811101000000123456", "DE00370400440532013000"})
		Finally
			System.Console.SetOut(console)
		End Try

		' Carriage returns are stripped so the expected text matches whether WriteLine ends lines
		' with CRLF or LF.
		Assert.Equal("IT60X0542811101000000123456: country IT, check digits 60, bank code X05428, branch code 11101, account number 000000123456" & vbLf &
			"DE00370400440532013000: Incorrect check digits" & vbLf, output.ToString().Replace(vbCr, ""))
	End Sub

End Class
