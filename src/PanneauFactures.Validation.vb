' Validates and saves the entry forms of the bills panel, copies attached files into the
' application folder, checks IBANs, and deletes the selected record after confirmation.
' ValiderFormulaire reads every control as text and applies the rules for its source. It resolves
' payee names against the records read from "Bénéficiaires", keeps status and history fields from
' the stored record, and only then calls depot.Enregistrer and closes the window. Any failed rule
' throws InvalidOperationException before the save, so nothing is written. Declining a
' confirmation box returns early, leaving the window open and unsaved. NettoyerIban and IBANValide
' are called in that order so the stored IBAN is the cleaned form that passed the check.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Partial Public NotInheritable Class PanneauFactures
    Inherits UserControl
    ''' <summary>
    ''' Collects the form into a case-insensitive name-to-text dictionary, adds derived keys such as
    ''' "Bénéficiaire ID" and the status fields, and saves it under item's Id, or 0 when item is
    ''' Nothing.
    ''' </summary>
    Private Sub ValiderFormulaire(source As String, item As Ligne, controles As Dictionary(Of String, Control), fenetre As Form)
        ' Toute valeur saisie est stockée sous forme textuelle.
        Dim valeurs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each paire In controles
            ' Les dates optionnelles laissées vides ne doivent pas être persistées par l'image par défaut d'un sélecteur dépourvu de coche.
            If (source = "Paiements réguliers" AndAlso paire.Key = "Dernière échéance") OrElse
               (source = "Abonnements et contrats" AndAlso (paire.Key = "Fin du contrat" OrElse paire.Key = "Résiliation prévue")) OrElse
               (source = "Remboursements et avoirs" AndAlso paire.Key = "Date reçue") OrElse
               (source = "Paiements contestés" AndAlso paire.Key = "Réponse attendue") Then
                ' A picker whose checkbox is cleared stores empty text, so an optional date left
                ' blank is not saved as the picker's displayed date.
                If TypeOf paire.Value Is DateTimePicker AndAlso Not DirectCast(paire.Value, DateTimePicker).Checked Then
                    valeurs(paire.Key) = ""
                    Continue For
                End If
            End If
            ' Every other control, including checked pickers, goes through Contenu, so later rules
            ' work on text only.
            valeurs(paire.Key) = Contenu(paire.Value)
        Next

        ' Une facture exige un bénéficiaire, un objet, un montant positif et une échéance.
        If sourcesFactures.Contains(source) Then
            ' The first entry of the account list is stored as empty text, meaning no account was
            ' chosen.
            Dim compteChoisi = TryCast(controles("Compte à débiter"), ComboBox)
            If compteChoisi IsNot Nothing AndAlso compteChoisi.SelectedIndex = 0 Then valeurs("Compte à débiter") = ""
            If Texte(valeurs, "Bénéficiaire").Length = 0 OrElse Texte(valeurs, "Objet").Length = 0 Then
                Throw New InvalidOperationException(L("Bénéficiaire et objet obligatoires.", "Payee and description are required."))
            End If
            ' Only a new bill (no item, or Id 0) must name a payee already in "Bénéficiaires"; its
            ' Id is stored as invariant-culture text to keep the link even if the name is looked
            ' up differently later.
            If item Is Nothing OrElse item.Id = 0 Then
                Dim recherche As String = Texte(valeurs, "Bénéficiaire")
                Dim fichePreexistante As FicheLocale = depot.Lire("Bénéficiaires").FirstOrDefault(Function(ficheBeneficiaire) String.Equals(Texte(ficheBeneficiaire.Valeurs, "Nom du bénéficiaire"), recherche, StringComparison.OrdinalIgnoreCase))
                If fichePreexistante Is Nothing Then
                    Throw New InvalidOperationException(L("Ce bénéficiaire n'existe pas dans « Bénéficiaires ». Créez sa fiche avant la facture pour conserver le lien.", "This payee is not registered under Payees. Create the payee record first to preserve the link."))
                End If
                valeurs("Bénéficiaire ID") = fichePreexistante.Id.ToString(CultureInfo.InvariantCulture)
            End If
            ' When editing a bill with no stored ID, the link is filled in if a payee with that
            ' name exists; if none does, the save goes on without it.
            If Not valeurs.ContainsKey("Bénéficiaire ID") Then
                Dim fiche = depot.Lire("Bénéficiaires").FirstOrDefault(Function(ficheBeneficiaire) String.Equals(Texte(ficheBeneficiaire.Valeurs, "Nom du bénéficiaire"), Texte(valeurs, "Bénéficiaire"), StringComparison.OrdinalIgnoreCase))
                If fiche IsNot Nothing Then valeurs("Bénéficiaire ID") = fiche.Id.ToString(CultureInfo.InvariantCulture)
            End If
            Dim montant = Nombre(Texte(valeurs, "Montant (CHF)"))
            If montant <= 0D Then Throw New InvalidOperationException(L("Indiquez un montant strictement positif.", "Enter a positive amount."))
            If Texte(valeurs, "Devise") <> "CHF" Then Throw New InvalidOperationException(L("Les factures de cette fiche sont libellées en CHF. Sélectionnez CHF.", "This bill form uses CHF amounts. Select CHF."))
            ' DateValeur returning the default date (Nothing) is treated as a missing or
            ' unreadable date.
            If DateValeur(Texte(valeurs, "Date d’échéance")) = Nothing Then Throw New InvalidOperationException(L("Date d'échéance obligatoire.", "A due date is required."))
            ' The invoice-date order check runs only under the "Ajouter une facture" heading and
            ' only when an invoice date is given.
            If rubrique.Titre = "Ajouter une facture" AndAlso
                DateValeur(Texte(valeurs, "Date de facture")) <> Nothing AndAlso
                DateValeur(Texte(valeurs, "Date d’échéance")) < DateValeur(Texte(valeurs, "Date de facture")) Then
                Throw New InvalidOperationException(L("L'échéance ne peut pas être antérieure à la date de facture. Corrigez l'une des deux dates.", "The due date cannot be earlier than the invoice date. Please correct one of the dates."))
            End If
            If item IsNot Nothing AndAlso item.Id > 0 Then
                ' The amount already paid is Total minus Reste. For example, total 500 and
                ' remaining 200 give 300 paid, so a new amount of 250 is refused.
                Dim dejaDecaisse = item.Total - item.Reste
                If montant < dejaDecaisse Then Throw New InvalidOperationException(L("Le nouveau total ne peut pas être inférieur aux versements déjà enregistrés.", "The new total cannot be lower than already recorded payments."))
                ' Status is never taken from the form on edit. A "Payé" bill whose amount is
                ' raised above what was paid becomes "Partiellement payé". In the example, paid
                ' 300 and a new amount of 400 give that change.
                valeurs("Statut") = Texte(item.Valeurs, "Statut")
                If valeurs("Statut").Equals("Payé", StringComparison.OrdinalIgnoreCase) AndAlso montant > dejaDecaisse Then valeurs("Statut") = "Partiellement payé"
            Else
                valeurs("Statut") = "À payer"
            End If

        ElseIf source = "Bénéficiaires" Then
            Dim nom As String = Texte(valeurs, "Nom du bénéficiaire")
            If nom.Length = 0 Then
                Throw New InvalidOperationException(L("Le nom du bénéficiaire est obligatoire.", "Payee name is required."))
            ElseIf depot.Lire(source).Any(Function(existant) (item Is Nothing OrElse existant.Id <> item.Id) AndAlso String.Equals(Texte(existant.Valeurs, "Nom du bénéficiaire"), nom, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException(L("Un bénéficiaire avec ce nom existe déjà. Modifiez la fiche existante plutôt que d'en créer une seconde.", "A payee with this name already exists. Edit the existing record instead of creating a duplicate."))
            ElseIf item IsNot Nothing AndAlso item.Id > 0 Then
                Dim ancienNom As String = Texte(item.Valeurs, "Nom du bénéficiaire")
                ' A rename is refused while any bill still carries the old name (exact,
                ' case-sensitive match). A change of letter case alone passes, because the first
                ' comparison ignores case.
                If Not String.Equals(ancienNom, nom, StringComparison.OrdinalIgnoreCase) AndAlso ToutesFactures().Any(Function(facture) Texte(facture.Valeurs, "Bénéficiaire") = ancienNom) Then
                    Throw New InvalidOperationException(L("Ce bénéficiaire est déjà utilisé sur une facture. Conservez son nom pour préserver les liens avec les factures existantes.", "This payee is already used by a bill. Keep the name to preserve links to existing bills."))
                End If
            End If
            Dim ibanNettoye As String = NettoyerIban(Texte(valeurs, "IBAN"))
            ' An empty IBAN is allowed. Otherwise the cleaned value must pass the checksum.
            If ibanNettoye.Length > 0 AndAlso Not IBANValide(ibanNettoye) Then Throw New InvalidOperationException(L("Cet IBAN n'a pas pu être vérifié. Copiez l'IBAN complet figurant dans les coordonnées bancaires (par exemple CH suivi de 19 caractères), et contrôlez tous ses chiffres. Un numéro de compte seul ne suffit pas. La vérification bancaire reste obligatoire.", "This IBAN could not be verified. Copy the full IBAN from your bank details (for example, CH followed by 19 characters) and check every digit. An account number alone is not enough. Bank validation remains mandatory."))
            ' Un changement d'IBAN exige une vérification humaine avant l'enregistrement.
            If item IsNot Nothing AndAlso item.Id > 0 AndAlso
               Not String.Equals(NettoyerIban(Texte(item.Valeurs, "IBAN")), ibanNettoye, StringComparison.OrdinalIgnoreCase) AndAlso
               MessageBox.Show(L("L'IBAN du bénéficiaire a changé. Vérifiez-le directement avec le bénéficiaire avant tout paiement. Continuer ?", "The payee IBAN has changed. Verify it directly with the payee before paying. Continue?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
            ' The cleaned form is stored, with spaces, the label and lowercase removed.
            valeurs("IBAN") = ibanNettoye

            ' Une charge régulière nomme un bénéficiaire existant et programme une suite d'échéances.
        ElseIf source = "Paiements réguliers" Then
            Dim comptePaiement = TryCast(controles("Compte"), ComboBox)
            ' As for bills, the first account entry means no account.
            If comptePaiement IsNot Nothing AndAlso comptePaiement.SelectedIndex = 0 Then valeurs("Compte") = ""
            If Texte(valeurs, "Bénéficiaire").Length = 0 OrElse Texte(valeurs, "Description").Length = 0 OrElse Nombre(Texte(valeurs, "Montant habituel")) <= 0D Then
                Throw New InvalidOperationException(L("Bénéficiaire, description et montant positif sont obligatoires.", "Payee, description and a positive amount are required."))
            End If
            Dim beneficiaireNom As String = Texte(valeurs, "Bénéficiaire")
            Dim beneficiaireLie As FicheLocale = Nothing
            For Each candidat In depot.Lire("Bénéficiaires")
                ' Payee lookup takes the first record whose name matches without regard to case.
                If String.Equals(Texte(candidat.Valeurs, "Nom du bénéficiaire"), beneficiaireNom, StringComparison.OrdinalIgnoreCase) Then beneficiaireLie = candidat : Exit For
            Next
            If beneficiaireLie Is Nothing Then
                Throw New InvalidOperationException(L("Créez d'abord ce bénéficiaire dans Bénéficiaires.", "Create this payee in Payees before scheduling a recurring bill."))
            End If
            valeurs("Bénéficiaire ID") = beneficiaireLie.Id.ToString(CultureInfo.InvariantCulture)
            Dim premiere = DateValeur(Texte(valeurs, "Première échéance")), derniere = DateValeur(Texte(valeurs, "Dernière échéance"))
            ' The first due date is required; the last is optional, but when given it must not be
            ' earlier.
            If premiere = Nothing OrElse (derniere <> Nothing AndAlso derniere < premiere) Then Throw New InvalidOperationException(L("Vérifiez les dates : la dernière échéance ne peut pas précéder la première.", "Check the dates: the last due date cannot precede the first."))
            ' Frequency is stored as returned by FrequenceFr, so the saved value does not depend
            ' on the wording shown in the form.
            valeurs("Fréquence") = FrequenceFr(Texte(valeurs, "Fréquence"))
            Dim rappel As String = Texte(valeurs, "Rappel avant (jours)")
            Dim joursRappel As Integer
            ' The reminder may be blank. Otherwise it must parse as an integer from 0 to 365, so
            ' "400", "-1" and "2.5" are all refused.
            If rappel.Length > 0 AndAlso (Not Integer.TryParse(rappel, joursRappel) OrElse joursRappel < 0 OrElse joursRappel > 365) Then Throw New InvalidOperationException(L("Le rappel doit contenir un nombre entier de jours entre 0 et 365.", "Reminder must be a whole number of days between 0 and 365."))

            ' Les abonnements conservent leur état propre.
        ElseIf source = "Abonnements et contrats" Then
            ' The supplier must exist in "Bénéficiaires"; its Id is stored the same way as for
            ' bills.
            If Texte(valeurs, "Service").Length = 0 Then Throw New InvalidOperationException(L("Nom du service obligatoire.", "Service name required."))
            Dim fournisseurNom As String = Texte(valeurs, "Fournisseur")
            Dim fournisseurLie As FicheLocale = Nothing
            For Each candidat In depot.Lire("Bénéficiaires")
                If String.Equals(Texte(candidat.Valeurs, "Nom du bénéficiaire"), fournisseurNom, StringComparison.OrdinalIgnoreCase) Then fournisseurLie = candidat : Exit For
            Next
            If fournisseurLie Is Nothing Then
                Throw New InvalidOperationException(L("Sélectionnez un fournisseur existant dans Bénéficiaires.", "Select an existing supplier in Payees."))
            End If
            valeurs("Bénéficiaire ID") = fournisseurLie.Id.ToString(CultureInfo.InvariantCulture)
            If Nombre(Texte(valeurs, "Prix")) <= 0D Then Throw New InvalidOperationException(L("Le prix du contrat doit être strictement positif.", "The contract price must be positive."))
            Dim debutContrat = DateValeur(Texte(valeurs, "Date de début")), prochainRenouvellement = DateValeur(Texte(valeurs, "Prochain renouvellement"))
            Dim finContrat = DateValeur(Texte(valeurs, "Fin du contrat")), dateResiliation = DateValeur(Texte(valeurs, "Résiliation prévue"))
            ' Start and next renewal are both required, and renewal may equal but not precede the
            ' start.
            If debutContrat = Nothing OrElse prochainRenouvellement = Nothing OrElse prochainRenouvellement < debutContrat Then Throw New InvalidOperationException(L("La prochaine date de renouvellement doit suivre la date de début.", "The next renewal must not precede the contract start date."))
            ' End and planned cancellation dates are optional, each checked against the start only
            ' when present.
            If (finContrat <> Nothing AndAlso finContrat < debutContrat) OrElse (dateResiliation <> Nothing AndAlso dateResiliation < debutContrat) Then Throw New InvalidOperationException(L("La date de fin ou de résiliation ne peut pas précéder le début du contrat.", "The end or cancellation date cannot precede the start date."))
            Dim preavis As String = Texte(valeurs, "Préavis (jours)")
            Dim joursPreavis As Integer
            ' A blank notice period is accepted, with the same 0 to 365 integer rule as reminders.
            If preavis.Length > 0 AndAlso (Not Integer.TryParse(preavis, joursPreavis) OrElse joursPreavis < 0 OrElse joursPreavis > 365) Then Throw New InvalidOperationException(L("Le préavis doit être un entier entre 0 et 365 jours.", "Notice period must be a whole number between 0 and 365 days."))
            valeurs("Périodicité") = FrequenceFr(Texte(valeurs, "Périodicité"))
            ' A new contract starts "Actif". An edit keeps the stored state, or falls back to
            ' "Actif" when that state is blank.
            valeurs("État") = If(item Is Nothing OrElse item.Id = 0, "Actif", If(Texte(item.Valeurs, "État").Length > 0, Texte(item.Valeurs, "État"), "Actif"))

            ' Un avoir est lié à une facture existante du même bénéficiaire ; un remboursement reçu ne se modifie plus.
        ElseIf source = "Remboursements et avoirs" Then
            Dim compteEncaissement = TryCast(controles("Compte"), ComboBox)
            If compteEncaissement IsNot Nothing AndAlso compteEncaissement.SelectedIndex = 0 Then valeurs("Compte") = ""
            Dim tiers As String = Texte(valeurs, "Tiers")
            If tiers.Length = 0 OrElse Nombre(Texte(valeurs, "Montant")) <= 0D Then Throw New InvalidOperationException(L("Tiers et montant positif obligatoires.", "Third party and positive amount required."))
            Dim typeCredit As String = Texte(valeurs, "Type (remboursement/avoir)")
            ' English list labels are mapped to their French values, so only "Remboursement" or
            ' "Avoir" is ever stored.
            If typeCredit = "Refund" Then typeCredit = "Remboursement" Else If typeCredit = "Credit note" Then typeCredit = "Avoir"
            If typeCredit <> "Remboursement" AndAlso typeCredit <> "Avoir" Then Throw New InvalidOperationException(L("Choisissez Remboursement ou Avoir.", "Choose Refund or Credit note."))
            valeurs("Type (remboursement/avoir)") = typeCredit
            If typeCredit = "Avoir" Then
                Dim referenceLiee As String = Texte(valeurs, "Facture liée")
                Dim factureAvoir As Ligne = Nothing
                For Each facture As Ligne In ToutesFactures()
                    ' Bills are identified by the text "Source #Id"; for example a bill with Id 12
                    ' in source S matches "S #12" exactly (ordinal, case-sensitive).
                    Dim cle As String = facture.Source & " #" & facture.Id.ToString(CultureInfo.InvariantCulture)
                    If String.Equals(referenceLiee, cle, StringComparison.Ordinal) Then factureAvoir = facture : Exit For
                Next
                If factureAvoir Is Nothing Then Throw New InvalidOperationException(L("Pour un avoir, choisissez une facture existante dans Facture liée.", "For a credit note, select an existing bill under Linked bill."))
                If Not String.Equals(Texte(factureAvoir.Valeurs, "Bénéficiaire"), tiers, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException(L("Le tiers de l'avoir doit être le bénéficiaire de la facture liée.", "The credit note third party must match the linked bill payee."))
                ' A credit note above the bill's remaining amount is refused, unless it is an
                ' existing record already marked "Reçu".
                If Nombre(Texte(valeurs, "Montant")) > factureAvoir.Reste Then
                    If item Is Nothing OrElse item.Id <= 0 OrElse Texte(item.Valeurs, "Statut") <> "Reçu" Then Throw New InvalidOperationException(L("L'avoir dépasse le reste dû de la facture.", "The credit note exceeds the linked bill's outstanding amount."))
                End If
                ' A credit note moves no money through an account, so its account is cleared.
                valeurs("Compte") = ""
            End If
            ' Once a refund is "Reçu", party, link, type, amount and account must match the stored
            ' text exactly. Its received date is restored from the record, overriding the form.
            If item IsNot Nothing AndAlso item.Id > 0 AndAlso Texte(item.Valeurs, "Statut") = "Reçu" Then
                For Each champ In {"Tiers", "Facture liée", "Type (remboursement/avoir)", "Montant", "Compte"}
                    If Not String.Equals(Texte(valeurs, champ), Texte(item.Valeurs, champ), StringComparison.Ordinal) Then Throw New InvalidOperationException(L("Ce remboursement est déjà comptabilisé. Annulez d'abord l'encaissement avant de modifier les montants ou les liens.", "This refund has been recorded. Reverse it before changing amounts or linked records."))
                Next
                valeurs("Date reçue") = Texte(item.Valeurs, "Date reçue")
            End If
            ' New records start "À recevoir"; edits keep the stored status.
            valeurs("Statut") = If(item Is Nothing OrElse item.Id = 0, "À recevoir", Texte(item.Valeurs, "Statut"))

            ' Une nouvelle contestation s'ouvre ; une contestation existante garde son état et son historique.
        ElseIf source = "Paiements contestés" Then
            Dim beneficiaireLitige As String = Texte(valeurs, "Bénéficiaire")
            Dim raisonLitige As String = Texte(valeurs, "Raison")
            ' The payee must be filled in and must match a directory record, ignoring case.
            If beneficiaireLitige.Length = 0 OrElse Not depot.Lire("Bénéficiaires").Any(Function(beneficiaire) String.Equals(Texte(beneficiaire.Valeurs, "Nom du bénéficiaire"), beneficiaireLitige, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException(L("Choisissez un bénéficiaire enregistré dans Bénéficiaires.", "Select a payee registered under Payees."))
            End If
            If raisonLitige.Length = 0 Then Throw New InvalidOperationException(L("Indiquez la raison de la contestation.", "Enter a reason for the dispute."))
            Dim montantConteste = Nombre(Texte(valeurs, "Montant contesté"))
            If montantConteste <= 0D Then Throw New InvalidOperationException(L("Le montant contesté doit être positif.", "Disputed amount must be positive."))
            Dim dateConteste = DateValeur(Texte(valeurs, "Date de contestation")), reponseAttendue = DateValeur(Texte(valeurs, "Réponse attendue"))
            ' The dispute date is required; the expected reply date may be blank, but not earlier.
            If dateConteste = Nothing OrElse (reponseAttendue <> Nothing AndAlso reponseAttendue < dateConteste) Then Throw New InvalidOperationException(L("La date de réponse attendue ne peut pas précéder la contestation.", "Expected response date cannot be before the dispute date."))

            ' Un litige peut viser n'importe quelle facture du registre, mais son bénéficiaire doit concorder si elle est renseignée.
            Dim liaison As String = Texte(valeurs, "Facture liée")
            ' The placeholder choice for no linked bill is stored as empty text.
            If liaison.StartsWith(L("Aucune facture liée", "No linked bill"), StringComparison.OrdinalIgnoreCase) Then liaison = ""
            ' Any label after " — " is cut off, so "S #12 — text" is stored as "S #12" and matches
            ' the key format used below.
            Dim separateur As Integer = liaison.IndexOf(" — ", StringComparison.Ordinal)
            If separateur >= 0 Then liaison = liaison.Substring(0, separateur)
            valeurs("Facture liée") = liaison
            If liaison.Length > 0 Then
                Dim factureLiee As Ligne = Nothing
                For Each candidat In ToutesFactures()
                    If liaison = candidat.Source & " #" & candidat.Id.ToString(CultureInfo.InvariantCulture) Then factureLiee = candidat : Exit For
                Next
                If factureLiee Is Nothing Then Throw New InvalidOperationException(L("La facture liée est introuvable.", "Linked bill not found."))
                If Not String.Equals(Texte(factureLiee.Valeurs, "Bénéficiaire"), beneficiaireLitige, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException(L("Le bénéficiaire doit être celui de la facture liée.", "Payee must match the linked bill."))
                ' The disputed amount is limited by the bill total, not by the remaining amount.
                If montantConteste > factureLiee.Total Then Throw New InvalidOperationException(L("Le montant contesté dépasse le total de la facture liée.", "Disputed amount exceeds the linked bill total."))
            End If
            ' Le litige conserve un lien stable vers la fiche bénéficiaire issue du répertoire.
            Dim beneficiaireReferent As FicheLocale = Nothing
            For Each candidat In depot.Lire("Bénéficiaires")
                If String.Equals(Texte(candidat.Valeurs, "Nom du bénéficiaire"), beneficiaireLitige, StringComparison.OrdinalIgnoreCase) Then beneficiaireReferent = candidat : Exit For
            Next
            ' The payee check above already found a match with the same comparison, so this lookup
            ' finds a record and sets the ID.
            If beneficiaireReferent IsNot Nothing Then valeurs("Bénéficiaire ID") = beneficiaireReferent.Id.ToString(CultureInfo.InvariantCulture)
            ' New disputes open as "Ouvert". Edits keep the stored state, reply history and
            ' closing date rather than form values.
            valeurs("État du dossier") = If(item Is Nothing OrElse item.Id = 0, "Ouvert", Texte(item.Valeurs, "État du dossier"))
            If item IsNot Nothing AndAlso item.Id > 0 Then
                valeurs("Historique des réponses") = Texte(item.Valeurs, "Historique des réponses")
                valeurs("Date de clôture") = Texte(item.Valeurs, "Date de clôture")
            End If
        End If

        ' Un fichier joint à la fiche est recopié dans le dossier des pièces jointes de l'application.
        For Each champPiece In {"Document joint", "Document", "Courrier joint"}
            ' Only values naming an existing file are copied; the stored value becomes the path of
            ' the copy.
            If valeurs.ContainsKey(champPiece) AndAlso valeurs(champPiece).Length > 0 AndAlso File.Exists(valeurs(champPiece)) Then
                valeurs(champPiece) = CopierPiece(valeurs(champPiece))
            End If
        Next

        ' 0 marks a new record for both the duplicate test and the save.
        Dim identifiantExistant As Long = If(item Is Nothing, 0, item.Id)
        ' Une facture de même numéro et de même bénéficiaire demande une confirmation.
        If sourcesFactures.Contains(source) AndAlso Texte(valeurs, "Numéro de facture").Length > 0 Then
            Dim numeroNouveau As String = Texte(valeurs, "Numéro de facture")
            Dim beneficiaireNouveau As String = Texte(valeurs, "Bénéficiaire")
            ' The record being edited is skipped only when both its Id and its source match.
            ' Number and payee are compared exactly, with case.
            If ToutesFactures().Any(Function(existant) (existant.Id <> identifiantExistant OrElse existant.Source <> source) AndAlso Texte(existant.Valeurs, "Numéro de facture") = numeroNouveau AndAlso Texte(existant.Valeurs, "Bénéficiaire") = beneficiaireNouveau) AndAlso
                MessageBox.Show(L("Une facture avec le même numéro et bénéficiaire existe déjà. Enregistrer tout de même ?", "A bill with the same number and payee already exists. Save anyway?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        End If
        ' Saving comes after every check, and the window closes only when no exception was thrown
        ' and no prompt was declined.
        depot.Enregistrer(source, valeurs, identifiantExistant)
        fenetre.Close()
    End Sub
    ''' <summary>
    ''' Copies the file into a "PiecesJointes" folder beside the store file, creating the folder if
    ''' needed. The name is a 32-digit GUID plus the original extension, so copies do not collide
    ''' and the source file stays untouched.
    ''' </summary>
    Private Function CopierPiece(chemin As String) As String
        Dim dossier = Path.Combine(Path.GetDirectoryName(depot.Chemin), "PiecesJointes")
        Directory.CreateDirectory(dossier)
        Dim destination = Path.Combine(dossier, Guid.NewGuid().ToString("N") & Path.GetExtension(chemin))
        File.Copy(chemin, destination)
        Return destination
    End Function
    ''' <summary>
    ''' NFKC folds compatibility forms, such as full-width letters and digits, to their plain
    ''' equivalents before trimming. For example "iban: ab12 3" becomes "AB123".
    ''' </summary>
    Private Shared Function NettoyerIban(texteIban As String) As String
        Dim iban As String = (If(texteIban, "")).Normalize(System.Text.NormalizationForm.FormKC).Trim()
        ' Retire l'étiquette « IBAN » qui précède parfois le numéro.
        If iban.Length > 4 AndAlso iban.StartsWith("IBAN", StringComparison.OrdinalIgnoreCase) AndAlso (Char.IsWhiteSpace(iban(4)) OrElse iban(4) = ":"c OrElse iban(4) = "-"c) Then
            iban = iban.Substring(4).Trim().TrimStart(":"c, "-"c).Trim()
        End If
        ' Only letters and digits are kept after upper-casing, which drops spaces and punctuation.
        ' Char.IsLetterOrDigit also keeps non-ASCII letters, which IBANValide then refuses.
        Return New String(iban.ToUpperInvariant().Where(Function(caractere) Char.IsLetterOrDigit(caractere)).ToArray())
    End Function
    Private Shared Function IBANValide(texteIban As String) As Boolean
        ' Cleans again, so the check also works on raw input.
        Dim iban As String = NettoyerIban(texteIban)
        ' Un IBAN suisse à clé modulo 97-10 mesure vingt et un caractères ; le contrôle ne confirme pas son attribution bancaire.
        If iban.Length < 15 OrElse iban.Length > 34 OrElse (iban.StartsWith("CH", StringComparison.Ordinal) AndAlso iban.Length <> 21) OrElse Not iban.All(Function(caractere) (caractere >= "0"c AndAlso caractere <= "9"c) OrElse (caractere >= "A"c AndAlso caractere <= "Z"c)) Then Return False
        ' As in the ISO 13616 check, the country code and check digits move to the end before the
        ' remainder is computed.
        Dim permute = iban.Substring(4) & iban.Substring(0, 4)
        Dim reste = 0
        For Each caractere In permute
            ' Letters become two-digit numbers from 10 to 35, for example C gives 12 and H gives
            ' 17, so "CH" contributes "1217".
            Dim valeur As String = If(caractere >= "A"c AndAlso caractere <= "Z"c, (Asc(caractere) - Asc("A"c) + 10).ToString(CultureInfo.InvariantCulture), caractere.ToString())
            For Each chiffre In valeur
                ' The remainder is folded digit by digit. It stays below 97, so reste * 10 + 9
                ' never exceeds 969 and no big-number type is needed.
                reste = (reste * 10 + Asc(chiffre) - Asc("0"c)) Mod 97
            Next
        Next
        ' A valid IBAN leaves remainder 1.
        Return reste = 1
    End Function
    ''' <summary>
    ''' Deletes the selected record together with its linked records, after showing their counts and
    ''' getting a Yes.
    ''' </summary>
    Private Sub SupprimerSelection()
        Dim item = Selection()
        ' Bank payments cannot be deleted here; they must be reversed instead.
        If item.Source = "Paiement bancaire" Then Throw New InvalidOperationException(L("Utilisez l'annulation bancaire, pas la suppression.", "Reverse the bank transaction instead of deleting it."))
        ' The preview counts dependent records and bank entries, and lists their types when there
        ' are any, before anything is removed.
        Dim rapport = SuppressionLiee.Apercu(depot.Chemin, item.Source, item.Id)
        If MessageBox.Show(L("SUPPRESSION DÉFINITIVE : ", "PERMANENT DELETION: ") & item.Source & " #" & item.Id.ToString() & Environment.NewLine & L("Autres fiches liées : ", "Other linked records: ") & rapport.Dependances.ToString() & Environment.NewLine & L("Écritures bancaires liées : ", "Linked bank transactions: ") & rapport.Mouvements.ToString() & Environment.NewLine & If(rapport.TypesDependants.Length > 0, rapport.TypesDependants & Environment.NewLine, "") & Environment.NewLine & L("Les soldes seront recalculés. Cette action est irréversible. Confirmer ?", "Balances will be recalculated. This cannot be undone. Confirm?"), "Paiements Pro", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            SuppressionLiee.Executer(depot.Chemin, item.Source, item.Id)
            ' Refreshes the panel only after an actual deletion.
            Actualiser()
        End If
    End Sub
End Class
