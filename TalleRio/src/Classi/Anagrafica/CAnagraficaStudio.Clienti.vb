''' <summary>
''' The customer checks that the code asks of the studio and that CAnagraficaStudio.vb does not declare. Each one is a
''' customer code like those of CAnagraficaStudio.vb, but no file names the codes, so no studio matches them.
''' </summary>
Partial Public Class CAnagraficaStudio
	Public Function IsAssidata() As Boolean
		Return False
	End Function
	Public Function IsCinqueSimona() As Boolean
		Return False
	End Function
	Public Function IsCynoLio() As Boolean
		Return False
	End Function
	Public Function IsDralelin() As Boolean
		Return False
	End Function
	Public Function IsLANRIRIX() As Boolean
		Return False
	End Function
	Public Function IsMinoVan() As Boolean
		Return False
	End Function
	Public Function IsMPM24() As Boolean
		Return False
	End Function
	Public Function IsNorbeZo() As Boolean
		Return False
	End Function
	Public Function IsSolbetro() As Boolean
		Return False
	End Function
	Public Function IsTarica() As Boolean
		Return False
	End Function
End Class
