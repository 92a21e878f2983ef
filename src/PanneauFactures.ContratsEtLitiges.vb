' Runs the actions for the selected row of the invoice panel: toggling a row's active flag,
' turning a contract renewal into an unpaid bill, cancelling contracts, recording or reversing
' refunds and credit notes through BanqueLocale, replying to and closing disputes, opening PDF
' payment preparation, and listing prepared PDFs. Each row action starts from Selection() and ends
' with Actualiser() so the grid shows the stored state. Most edits copy the row's Valeurs into a
' new case-insensitive dictionary, change a few fields and save it with depot.Enregistrer under
' the row's Source and Id. Rule violations are raised as InvalidOperationException with bilingual
' text from L.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl

    ''' <summary>
    ''' Flips "Actif": only an exact "Non" becomes "Oui"; any other value, including a missing or
    ''' empty one, becomes "Non".
    ''' </summary>
    Private Sub BasculerRegulier()
        Dim ligne = Selection()
        Dim valeurs = New Dictionary(Of String, String)(ligne.Valeurs, StringComparer.OrdinalIgnoreCase)
        valeurs("Actif") = If(Texte(valeurs, "Actif") = "Non", "Oui", "Non")
        depot.Enregistrer(ligne.Source, valeurs, ligne.Id)
        Actualiser()
    End Sub

    ''' <summary>
    ''' Validates the contract, finds its supplier among payees, writes one bill per renewal date,
    ''' then moves the contract to its next renewal or ends it; the bill is removed again if the
    ''' contract cannot be saved.
    ''' </summary>
    Private Sub GenererContrat()
        Dim ligne = Selection()
        Dim statut = Texte(ligne.Valeurs, "État")
        ' Once a contract is "Résilié" (set by TerminerContrat) or "Terminé" (set below when the
        ' last renewal is billed), no further bill can be generated from it.
        If statut = "Résilié" OrElse statut = "Terminé" Then Throw New InvalidOperationException(L("Ce contrat est résilié ou terminé.", "This contract has been cancelled or ended."))
        Dim montant = Nombre(Texte(ligne.Valeurs, "Prix"))
        If montant <= 0 Then Throw New InvalidOperationException(L("Indiquez un prix de contrat positif.", "Enter a positive contract price."))
        Dim echeance = DateValeur(Texte(ligne.Valeurs, "Prochain renouvellement"))
        ' A default Date from DateValeur is treated as "no renewal date", so nothing can be billed
        ' without one.
        If echeance = Nothing Then Throw New InvalidOperationException(L("Indiquez la prochaine date de renouvellement.", "Enter the next renewal date."))
        Dim finContrat = DateValeur(Texte(ligne.Valeurs, "Fin du contrat"))
        Dim resiliationPrevue = DateValeur(Texte(ligne.Valeurs, "Résiliation prévue"))
        ' The end date is inclusive and the cancellation date exclusive: a renewal falling on the
        ' end date is still billed, but one falling on the cancellation date is refused.
        If (finContrat <> Nothing AndAlso echeance > finContrat) OrElse
           (resiliationPrevue <> Nothing AndAlso echeance >= resiliationPrevue) Then
            Throw New InvalidOperationException(L("Cette échéance dépasse la fin ou la résiliation du contrat.", "This renewal is after the contract end or cancellation date."))
        End If

        Dim fournisseurNom = Texte(ligne.Valeurs, "Fournisseur")
        Dim beneficiaire As FicheLocale = Nothing
        ' Matching is by name, case-insensitive; the first payee with that name is used and any
        ' later duplicates are ignored.
        For Each fiche In depot.Lire("Bénéficiaires")
            If String.Equals(Texte(fiche.Valeurs, "Nom du bénéficiaire"), fournisseurNom, StringComparison.OrdinalIgnoreCase) Then
                beneficiaire = fiche
                Exit For
            End If
        Next
        If beneficiaire Is Nothing Then Throw New InvalidOperationException(L("Fournisseur introuvable dans Bénéficiaires. Créez ou corrigez sa fiche avant de générer.", "Supplier not found in Payees. Create or correct that record before generating a bill."))

        Dim originePermanente = "contract:" & ligne.Id.ToString(CultureInfo.InvariantCulture) & ":" & echeance.ToString("yyyyMMdd")
        If ToutesFactures().Any(Function(existante) Texte(existante.Valeurs, "Origine automatique") = originePermanente) Then Throw New InvalidOperationException(L("Une facture existe déjà pour cette échéance.", "A bill already exists for this renewal."))
        ' The following renewal is computed before asking the user, because it decides whether
        ' this bill is the contract's last one.
        Dim prochaine = AvancerDate(echeance, Texte(ligne.Valeurs, "Périodicité"))
        Dim terminer = Texte(ligne.Valeurs, "Périodicité") = "Une seule fois" OrElse (finContrat <> Nothing AndAlso prochaine > finContrat) OrElse (resiliationPrevue <> Nothing AndAlso prochaine >= resiliationPrevue)
        ' Declining returns before anything is written, so the contract keeps its current renewal
        ' date.
        If MessageBox.Show(L("Générer une facture de ", "Generate an unpaid bill of ") & montant.ToString("N2") & " CHF" & L(" pour ", " for ") & fournisseurNom & " (" & echeance.ToString("dd.MM.yyyy") & ")?" & Environment.NewLine & L("Aucun paiement bancaire ne sera créé.", "No bank transaction will be created."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' The amount is stored with the invariant culture so it always has a dot decimal
        ' separator, while dates use the fixed dd.MM.yyyy text form; the bill number mirrors the
        ' origin key, e.g. "CONTRAT-42-" plus the eight-digit date.
        Dim facture As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Numéro de facture", "CONTRAT-" & ligne.Id.ToString(CultureInfo.InvariantCulture) & "-" & echeance.ToString("yyyyMMdd")},
            {"Bénéficiaire", fournisseurNom},
            {"Bénéficiaire ID", beneficiaire.Id.ToString(CultureInfo.InvariantCulture)},
            {"Objet", Texte(ligne.Valeurs, "Service")},
            {"Catégorie", Texte(beneficiaire.Valeurs, "Catégorie")},
            {"Montant (CHF)", montant.ToString("0.00", CultureInfo.InvariantCulture)},
            {"Devise", "CHF"},
            {"Date de facture", Date.Today.ToString("dd.MM.yyyy")},
            {"Date d’échéance", echeance.ToString("dd.MM.yyyy")},
            {"Statut", "À payer"},
            {"Origine automatique", originePermanente},
            {"Contrat ID", ligne.Id.ToString(CultureInfo.InvariantCulture)}
        }
        ' The returned id is kept so this bill can be deleted if updating the contract fails.
        Dim factureId = depot.Enregistrer("Toutes mes factures", facture, 0L)
        Try
            Dim valeurs = New Dictionary(Of String, String)(ligne.Valeurs, StringComparer.OrdinalIgnoreCase)
            valeurs("Dernier renouvellement") = echeance.ToString("dd.MM.yyyy")
            If terminer Then
                valeurs("Prochain renouvellement") = ""
                valeurs("État") = "Terminé"
            Else
                valeurs("Prochain renouvellement") = prochaine.ToString("dd.MM.yyyy")
                valeurs("État") = "Actif"
            End If
            depot.Enregistrer(ligne.Source, valeurs, ligne.Id)
        Catch
            depot.Supprimer("Toutes mes factures", factureId)
            Throw
        End Try
        Actualiser()
        MessageBox.Show(L("Facture créée dans Toutes mes factures et Factures à payer.", "Bill created under All my bills and Bills to pay."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    Private Sub TerminerContrat()
        Dim ligne = Selection()
        If MessageBox.Show(L("Confirmer la résiliation du contrat ? Cette action n'envoie aucun courrier au fournisseur.", "Mark this contract cancelled? No notice is sent to the provider."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim valeurs = New Dictionary(Of String, String)(ligne.Valeurs, StringComparer.OrdinalIgnoreCase)
        valeurs("État") = "Résilié"
        valeurs("Résiliation prévue") = Date.Today.ToString("dd.MM.yyyy")
        depot.Enregistrer(ligne.Source, valeurs, ligne.Id)
        Actualiser()
    End Sub

    ''' <summary>
    ''' Opens the bill editor with no existing record, pre-filled with the selected payee's name,
    ''' targeting "Toutes mes factures".
    ''' </summary>
    Private Sub FactureBeneficiaire()
        Dim ligne = Selection()
        EditerFiche(Nothing, Texte(ligne.Valeurs, "Nom du bénéficiaire"), "Toutes mes factures")
    End Sub
    ''' <summary>
    ''' A credit note is applied to its linked bill with account 0L and no dialog; a cash refund
    ''' needs a bank account chosen in a small modal dialog before BanqueLocale records it.
    ''' </summary>
    Private Sub EncaisserRemboursement()
        Dim ligne = Selection()
        ' Rows from any other source are ignored without a message.
        If ligne.Source <> "Remboursements et avoirs" Then Return

        If Texte(ligne.Valeurs, "Statut") = "Reçu" Then Throw New InvalidOperationException(L("Ce remboursement ou avoir est déjà comptabilisé.", "This refund or credit note is already recorded."))
        If Nombre(Texte(ligne.Valeurs, "Montant")) <= 0 Then Throw New InvalidOperationException(L("Montant invalide.", "Invalid amount."))
        ' Only the exact text "Avoir" counts as a credit note; every other type value is handled
        ' as a refund to a bank account.
        Dim estAvoir = Texte(ligne.Valeurs, "Type (remboursement/avoir)") = "Avoir"

        ' The BanqueLocale instance stays open while the modal dialog runs, because the confirm
        ' button's handler posts through it.
        Using b As New BanqueLocale(depot.Chemin)
            If estAvoir Then
                If MessageBox.Show(L("Appliquer cet avoir à la facture liée ? Aucun mouvement bancaire ne sera créé.", "Apply this credit note to its linked bill? No bank transaction will be created."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                b.ComptabiliserRemboursement(ligne.Id, 0L, Date.Today)
            Else
                Dim comptes = b.ListeComptes(True)
                If comptes.Count = 0 Then Throw New InvalidOperationException(L("Ajoutez d'abord un compte bancaire.", "Create a bank account first."))
                Using dlg As New Form With {.Text = L("Encaissement du remboursement", "Record a refund"), .ClientSize = New Size(550, 190), .StartPosition = FormStartPosition.CenterParent}
                    Dim panneau As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(20)}
                    Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 480}
                    For Each compte In comptes : cmb.Items.Add(compte.Value) : Next
                    Dim courant = Texte(ligne.Valeurs, "Compte")
                    Dim index = cmb.FindStringExact(courant)
                    ' Preselects the account whose name exactly matches the row's "Compte" value,
                    ' otherwise the first account.
                    cmb.SelectedIndex = If(index >= 0, index, 0)
                    panneau.Controls.Add(cmb)
                    panneau.Controls.Add(Bouton(L("Confirmer l'encaissement", "Confirm refund"), Sub()
                                                                                               b.ComptabiliserRemboursement(ligne.Id, comptes(cmb.SelectedIndex).Key, Date.Today)
                                                                                               dlg.DialogResult = DialogResult.OK
                                                                                               dlg.Close()
                                                                                           End Sub, False))
                    dlg.Controls.Add(panneau)
                    dlg.ShowDialog(FindForm())
                End Using
            End If
        End Using
        ' Runs whether the refund dialog was confirmed or closed; declining a credit note returns
        ' earlier and skips the refresh.
        Actualiser()
    End Sub
    Private Sub AnnulerRemboursement()
        Dim ligne = Selection()
        If ligne.Source <> "Remboursements et avoirs" Then Return
        ' Only rows marked "Reçu" by EncaisserRemboursement can be reversed.
        If Texte(ligne.Valeurs, "Statut") <> "Reçu" Then Throw New InvalidOperationException(L("Aucun encaissement ou avoir appliqué à annuler pour cette ligne.", "No recorded refund or applied credit note to reverse for this record."))
        If MessageBox.Show(L("Annuler l'avoir ou le remboursement enregistré ? L'historique bancaire reste conservé.", "Reverse the recorded refund or credit note? The bank audit trail remains intact."), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Using b As New BanqueLocale(depot.Chemin) : b.AnnulerRemboursement(ligne.Id) : End Using
        Actualiser()
    End Sub
    ''' <summary>
    ''' Stores a reply as a new record in "Réponses aux litiges", linked to the dispute by its Id;
    ''' closed disputes accept no replies.
    ''' </summary>
    Private Sub AjouterReponse()
        Dim ligne = Selection()
        If Texte(ligne.Valeurs, "État du dossier") = "Clôturé" Then Throw New InvalidOperationException(L("Ce litige est clôturé. Vous ne pouvez plus ajouter de réponse.", "This dispute is closed. No further replies can be added."))

        Using dialogue As New Form With {
            .Text = L("Réponse au litige", "Dispute reply"),
            .ClientSize = New Size(740, 360),
            .StartPosition = FormStartPosition.CenterParent,
            .MinimumSize = New Size(680, 320)
        }
            Dim table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Padding = New Padding(18)}
            table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0F))
            Dim message As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
            table.Controls.Add(message, 0, 0)
            Dim boutons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            boutons.Controls.Add(Bouton(L("Enregistrer la réponse", "Save reply"), Sub()
                                                                                       ' A blank or whitespace-only reply shows a warning
                                                                                       ' and keeps the dialog open.
                                                                                       If message.Text.Trim().Length = 0 Then
                                                                                           MessageBox.Show(L("Saisissez une réponse avant d'enregistrer.", "Enter a reply first."), "Paiements Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                                                           Return
                                                                                       End If
                                                                                       Dim valeurs = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                                                                            {"Litige ID", ligne.Id.ToString(CultureInfo.InvariantCulture)},
                                                                                            {"Date", Date.Today.ToString("dd.MM.yyyy")},
                                                                                            {"Auteur", "Utilisateur"},
                                                                                            {"Message", message.Text.Trim()}
                                                                                        }
                                                                                       ' No Id is passed, so each saved reply is a separate
                                                                                       ' record and the dispute row itself is not changed.
                                                                                       depot.Enregistrer("Réponses aux litiges", valeurs)
                                                                                       dialogue.DialogResult = DialogResult.OK
                                                                                       dialogue.Close()
                                                                                   End Sub, False))
            boutons.Controls.Add(Bouton(L("Annuler", "Cancel"), Sub() dialogue.Close(), True))
            table.Controls.Add(boutons, 0, 1)
            dialogue.Controls.Add(table)
            dialogue.ShowDialog(FindForm())
        End Using
        ' Runs after either Save or Cancel.
        Actualiser()
    End Sub
    Private Sub CloturerLitige()
        Dim ligne = Selection()
        If Texte(ligne.Valeurs, "État du dossier") = "Clôturé" Then Throw New InvalidOperationException(L("Ce litige est déjà clôturé.", "This dispute is already closed."))
        If MessageBox.Show(L("Clôturer ce litige ? Aucun courrier n'est envoyé automatiquement.", "Close this dispute? No notice is sent automatically."), "Paiements Pro", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        Dim valeurs = New Dictionary(Of String, String)(ligne.Valeurs, StringComparer.OrdinalIgnoreCase)
        ' Setting "Clôturé" makes AjouterReponse refuse new replies and makes this method refuse a
        ' second closing.
        valeurs("État du dossier") = "Clôturé"
        valeurs("Date de clôture") = Date.Today.ToString("dd.MM.yyyy")
        depot.Enregistrer(ligne.Source, valeurs, ligne.Id)
        Actualiser()
    End Sub

    Private Sub PreparerPdfSelection()
        Dim ligne = Selection()
        ' Only rows from one of the sourcesFactures sources that still have a positive remaining
        ' amount can be prepared on their own.
        If Not sourcesFactures.Contains(ligne.Source) Then Throw New InvalidOperationException(L("Sélectionnez une facture non réglée.", "Select an unpaid bill."))
        If ligne.Reste <= 0 Then Throw New InvalidOperationException(L("Cette facture ne présente plus de montant à régler.", "This bill has no remaining balance."))
        PreparationPaiementsPdf.Ouvrir(depot, anglais, FindForm, ligne.Source, ligne.Id)
    End Sub

    Private Sub PreparerPdfMois()
        ' An empty source with Id 0L opens the preparation without a preselected bill.
        PreparationPaiementsPdf.Ouvrir(depot, anglais, FindForm, "", 0L)
    End Sub

    ''' <summary>
    ''' Returns the PDFs found directly in the folder, newest first, each with a date, a payment
    ''' month label, a document type and a full-PDF flag; a missing folder yields an empty list.
    ''' </summary>
    Private Function ListePdfPrepares(dossier As String) As List(Of PdfPrepareArchive)
        Dim fichiers As New List(Of PdfPrepareArchive)
        If Not Directory.Exists(dossier) Then Return fichiers

        For Each chemin In Directory.EnumerateFiles(dossier, "*.pdf", SearchOption.TopDirectoryOnly)
            Dim info As New FileInfo(chemin)
            Dim dateCreation = info.CreationTime
            Dim stamp As Date
            ' A name starting with a 19-character "yyyyMMdd_HHmmss_fff" stamp followed by "_"
            ' overrides the file system creation time, so the order survives file copies.
            If info.Name.Length >= 20 AndAlso info.Name(19) = "_"c AndAlso Date.TryParseExact(info.Name.Substring(0, 19), "yyyyMMdd_HHmmss_fff", CultureInfo.InvariantCulture, DateTimeStyles.None, stamp) Then dateCreation = stamp
            Dim estComplet = Regex.IsMatch(info.Name, "_Complet\.pdf$", RegexOptions.IgnoreCase)
            ' E-banking files without the "_Complet" suffix are checked by content: a page box of
            ' 1684 by 1191 in the first bytes marks them as full PDFs; an IOException while
            ' reading leaves them classed as E-banking PDFs.
            If Not estComplet AndAlso info.Name.IndexOf("PaiementsPro_Ebanking_", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Try
                    Using flux As New FileStream(chemin, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        ' At most the first 8192 bytes are read; an empty file is not inspected.
                        Dim nbOctets = CInt(Math.Min(8192L, flux.Length))
                        If nbOctets > 0 Then
                            Dim buffer(nbOctets - 1) As Byte
                            Dim lu = flux.Read(buffer, 0, buffer.Length)
                            ' A single-byte code page turns each byte into one character, so the
                            ' regex can scan the raw PDF text.
                            estComplet = Regex.IsMatch(System.Text.Encoding.GetEncoding(28591).GetString(buffer, 0, lu), "/MediaBox\s*\[\s*0\s+0\s+1684\s+1191\s*\]")
                        End If
                    End Using
                Catch ex As IOException
                End Try
            End If
            Dim mois = "—"
            Dim typeDocument = If(estComplet, L("PDF complet", "Full PDF"), L("PDF pour E-banking", "E-banking PDF"))
            ' Takes a four-digit year and two-digit month placed before an optional numeric suffix
            ' and the Ebanking/Complet ending; older names are tried with the fallback pattern on
            ' the next line.
            Dim match = Regex.Match(info.Name, "_(\d{4})_(\d{2})(?:_\d+)?_(?:Ebanking|Complet)\.pdf$", RegexOptions.IgnoreCase)
            If Not match.Success Then match = Regex.Match(info.Name, "PaiementsPro_Ebanking_(\d{4})_(\d{2})", RegexOptions.IgnoreCase)
            If match.Success Then
                Dim annee = Integer.Parse(match.Groups(1).Value, CultureInfo.InvariantCulture)
                Dim periodeMois = Integer.Parse(match.Groups(2).Value, CultureInfo.InvariantCulture)
                ' Out-of-range values such as month 13 would make the Date constructor throw, so
                ' they leave the label as "—".
                If annee >= 1 AndAlso annee <= 9999 AndAlso periodeMois >= 1 AndAlso periodeMois <= 12 Then
                    Dim periode As New Date(annee, periodeMois, 1)
                    mois = periode.ToString("MMMM yyyy", If(anglais, CultureInfo.GetCultureInfo("en-US"), CultureInfo.GetCultureInfo("fr-CH")))
                End If
            End If
            ' Individual payment orders get their own label unless they were detected as full
            ' PDFs.
            If Not estComplet AndAlso info.Name.IndexOf("PaiementsPro_Ordre_", StringComparison.OrdinalIgnoreCase) >= 0 Then typeDocument = L("Ordre individuel", "Individual payment")
            fichiers.Add(New PdfPrepareArchive With {.Chemin = chemin, .DateCreation = dateCreation, .MoisPaiement = mois, .TypeDocument = typeDocument, .EstComplet = estComplet})
        Next

        ' Files with equal dates are ordered by file name, also descending and case-insensitive.
        Return fichiers.OrderByDescending(Function(f) f.DateCreation).ThenByDescending(Function(f) Path.GetFileName(f.Chemin), StringComparer.OrdinalIgnoreCase).ToList()
    End Function

End Class
