' Builds a file-name wildcard from the major and minor numbers of the database version, and
' returns an empty string if that version cannot be parsed.
Partial Public Module FunzioniEStampeBralaTix

	Public Function GetVersionePerEstensioneFile_Load() As String
		Dim sNomeFileXLSDaCaricare As String = ""
		Dim vs As New System.Version()

		Try
			vs = New System.Version(MainInstaller().ParametriDiVersione.VersioneAttualeNelDB)
			' The numbers are joined with no separator, so version 3.12.0 gives "312*".
			sNomeFileXLSDaCaricare = vs.Major & vs.Minor & "*"
		Catch ex As Exception
			sNomeFileXLSDaCaricare = ""
		End Try

		Return sNomeFileXLSDaCaricare

	End Function
End Module
