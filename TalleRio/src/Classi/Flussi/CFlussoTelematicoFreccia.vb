''' <summary>
''' Flusso di bollettini bancari Freccia emessi per le rate: gruppi CFlussoTelematicoFreccia_Gruppo, codici a
''' 16 cifre, controllo CIN dei dati del bollettino.
''' </summary>
Public Class CFlussoTelematicoFreccia
    Inherits CFlussoTelematico_Rate

    Public Sub New()
        MyBase.New()
        If Not MainInstaller().InizializzazioneModelliClassiInCorso Then
            LinkOrigine = MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.Freccia)
        End If
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vDett As CPerDetails = DirectCast(vSender, CPerCollDetails).TrovaDalNome("Gruppi")
        vDett.ClasseElementi = GetType(CFlussoTelematicoFreccia_Gruppo)
        vDett.AutoCaricamento = True
    End Sub

    ''' <summary>
    ''' Il carattere di controllo (CIN) di una stringa del bollettino: somma dei valori dei caratteri in posizione
    ''' dispari (tabella CIN, A/0=1, B/1=0, C/2=5, D/3=7, E/4=9, F/5=13, G/6=15, H/7=17, I/8=19, J/9=21, K=2,
    ''' L=4, M=18, N=20, O=11, P=3, Q=6, R=8, S=12, T=14, U=16, V=10, W=22, X=25, Y=24, Z=23) e di quelli in
    ''' posizione pari (A/0=0 ... Z=25), modulo 26, come lettera A-Z.
    ''' </summary>
    Public Function GetCINFreccia(pStringa As String) As String
        Dim vDispari() As Integer = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
        Dim vSomma As Integer = 0
        Dim vPos As Integer = 0
        For Each c As Char In If(pStringa, "").ToUpper
            Dim vIndice As Integer
            If Char.IsDigit(c) Then
                vIndice = AscW(c) - AscW("0"c)
            ElseIf c >= "A"c AndAlso c <= "Z"c Then
                vIndice = AscW(c) - AscW("A"c)
            Else
                Continue For
            End If
            vPos += 1
            If vPos Mod 2 = 1 Then
                vSomma += vDispari(vIndice)
            Else
                vSomma += vIndice
            End If
        Next
        Return ChrW(AscW("A"c) + (vSomma Mod 26))
    End Function

End Class
