' Prints the parts of each IBAN given on the command line, read with the definitions shipped beside this program.
Public Module Program
	Sub Main(ByVal args() As String)
		IBANDefinitions.ReadDefinitions(IO.Path.Combine(AppContext.BaseDirectory, "IBANDefinitions.xml"))

		For Each iban As String In args
			Try
				Dim parts As IBANContents = IBANAnalyzer.AnalyzeIBAN(iban)
				Console.WriteLine("{0}: country {1}, check digits {2}, bank code {3}, branch code {4}, account number {5}", iban, parts.CountryCode, parts.CheckDigits, parts.BankCode, parts.BranchCode, parts.AccountNumber)
			Catch ex As Exception
				Console.WriteLine("{0}: {1}", iban, ex.Message)
			End Try
		Next
	End Sub
End Module
