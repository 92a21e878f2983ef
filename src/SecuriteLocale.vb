' Optional local password lock. Definir stores a random salt and a PBKDF2-SHA256 derived key as
' preferences, and EstActive treats a non-empty stored hash as the lock being on. Verifier derives
' a key from a candidate password with the stored salt and compares it with the stored one.
' DemanderMotDePasse shows a modal prompt whose Unlock button calls Verifier. While no hash is
' stored, Verifier and DemanderMotDePasse both return True without asking anything.
Imports System.Security.Cryptography

''' <summary>
''' Mot de passe de sécurité, 100% LOCAL, 100% optionnel.
''' Stocké dans la base : JAMAIS le mot de passe lui-même, uniquement un
''' mot de passe dérivé (PBKDF2-SHA256, 210 000 itérations, sel aléatoire).
''' Inactif tant qu'un mot de passe n'a pas été défini : l'app fonctionne alors
''' normalement.
''' </summary>
Public NotInheritable Class SecuriteLocale

    Private Sub New()
    End Sub

    Public Shared Function EstActive(baseLocale As BaseLocale) As Boolean
        Return Not String.IsNullOrEmpty(baseLocale.LirePreference("securite_hash", ""))
    End Function

    Public Shared Sub Definir(baseLocale As BaseLocale, motDePasse As String)
        ' Null, empty or anything under 10 characters is rejected before anything is written, so
        ' the previous password stays in place.
        If String.IsNullOrEmpty(motDePasse) OrElse motDePasse.Length < 10 Then
            Throw New ArgumentException("Le mot de passe doit contenir au moins 10 caractères.")
        End If
        ' Sel(15) gives 16 bytes, as VB array bounds are inclusive; a fresh salt on each call
        ' means setting the same password twice stores different hashes.
        Dim sel(15) As Byte
        RandomNumberGenerator.Fill(sel)
        Dim hash = New Rfc2898DeriveBytes(
            motDePasse, sel, 210000, HashAlgorithmName.SHA256).GetBytes(32)
        ' The salt goes first because EstActive keys on the hash, so the lock only counts as on
        ' once its salt is already stored.
        baseLocale.EnregistrerPreference("securite_sel", Convert.ToBase64String(sel))
        baseLocale.EnregistrerPreference("securite_hash", Convert.ToBase64String(hash))
    End Sub

    Public Shared Function Verifier(baseLocale As BaseLocale, motDePasse As String) As Boolean
        If Not EstActive(baseLocale) Then Return True
        Try
            Dim sel = Convert.FromBase64String(baseLocale.LirePreference("securite_sel", ""))
            Dim hashAttendu = Convert.FromBase64String(baseLocale.LirePreference("securite_hash", ""))
            ' Same iteration count and algorithm as Definir, asking for the stored byte count, so
            ' a matching password reproduces the stored bytes exactly.
            Dim hashSaisi = New Rfc2898DeriveBytes(
                If(motDePasse, ""), sel, 210000, HashAlgorithmName.SHA256).GetBytes(hashAttendu.Length)
            ' The comparison time does not depend on where the two arrays first differ.
            Return CryptographicOperations.FixedTimeEquals(hashSaisi, hashAttendu)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Boîte de saisie : False si l'utilisateur abandonne.</summary>
    Public Shared Function DemanderMotDePasse(proprietaire As Form, baseLocale As BaseLocale,
                                              anglais As Boolean) As Boolean
        If Not EstActive(baseLocale) Then Return True
        Using dlg As New Form With {.Text = If(anglais, "Unlock Paiements Pro", "Déverrouiller Paiements Pro"),
                                    .Size = New Size(530, 260), .MinimumSize = New Size(500, 250),
                                    .StartPosition = FormStartPosition.CenterParent,
                                    .FormBorderStyle = FormBorderStyle.FixedDialog,
                                    .MaximizeBox = False, .MinimizeBox = False,
                                    .Font = New Font("Segoe UI", 11), .BackColor = Color.White,
                                    .AutoScaleMode = AutoScaleMode.Dpi}
            Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(25)}
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 45.0F))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            Dim lblTitre As New Label With {.Text = If(anglais, "Enter your security password", "Saisissez votre mot de passe de sécurité"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
            Dim txt As New TextBox With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = True}
            Dim btnPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim btnOk = New Button With {.Text = If(anglais, "Unlock", "Déverrouiller"), .Width = 160, .Height = 45}
            Dim btnAnnul = New Button With {.Text = If(anglais, "Cancel", "Annuler"), .Width = 130, .Height = 45, .DialogResult = DialogResult.Cancel}
            ' A wrong entry keeps the dialog open and clears the box for another try; only a match
            ' sets OK.
            AddHandler btnOk.Click, Sub(sender, args)
                                        If Verifier(baseLocale, txt.Text) Then
                                            dlg.DialogResult = DialogResult.OK : dlg.Close()
                                        Else
                                            MessageBox.Show(dlg, If(anglais, "Incorrect password.", "Mot de passe incorrect."), dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                            txt.Clear()
                                        End If
                                    End Sub
            ' RightToLeft flow puts the first control added at the right edge, so Cancel ends up
            ' rightmost with Unlock to its left.
            btnPanel.Controls.Add(btnAnnul)
            btnPanel.Controls.Add(btnOk)
            tlp.Controls.Add(lblTitre, 0, 0)
            tlp.Controls.Add(txt, 0, 1)
            tlp.Controls.Add(btnPanel, 0, 2)
            dlg.Controls.Add(tlp)
            ' Enter runs the Unlock handler and Escape cancels; any close without a match returns
            ' False.
            dlg.AcceptButton = btnOk : dlg.CancelButton = btnAnnul
            Return dlg.ShowDialog(proprietaire) = DialogResult.OK
        End Using
    End Function
End Class
