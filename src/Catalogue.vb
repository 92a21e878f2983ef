' Builds the fixed catalogue of screens for a household bill and budget application, grouped into
' seven sections from the home dashboard to settings and help. One function creates a new list on
' each call and appends one EcranDefinition per screen. Each entry gets a section name, a title, a
' one-line description and three string arrays. The contents suggest form field labels, then
' shorter column headings, then action button labels. The data lives only in these literals, and
' entries of one section sit next to each other, so list order follows the order written here.
Option Strict On
Option Explicit On

''' <summary>
''' Members of a VB module are implicitly Shared, so CreerEcrans is called without an instance,
''' either as Catalogue.CreerEcrans() or unqualified from the same project.
''' </summary>
Public Module Catalogue

    ''' <summary>
    ''' Builds the result by one Add per screen in source order, with no sorting, filtering or
    ''' duplicate check. Index 0 is therefore "Tableau de bord" and index 1 is "À payer bientôt".
    ''' Inserting an entry shifts the indexes of every later one, so any caller that addresses
    ''' screens by position must be updated.
    ''' </summary>
    Public Function CreerEcrans() As List(Of EcranDefinition)
        ' A new list is allocated on every call, so a caller that edits, sorts or clears the
        ' returned list never affects the list produced by a later call. Each call also rebuilds
        ' every entry and every array.
        Dim liste As New List(Of EcranDefinition)

        ' ===== Accueil =====
        liste.Add(New EcranDefinition("Accueil", "Tableau de bord", "La situation de votre ménage en un coup d’œil.",
            {"Ménage", "Période", "Compte principal"},
            {"Indicateur", "Valeur", "Commentaire"},
            {"Actualiser", "Voir les échéances", "Ajouter une facture", "Enregistrer en PDF", "Enregistrer en Excel"}))
        ' The second argument is the screen title, and the first repeats the section text exactly.
        ' Any code that groups entries by section depends on identical spelling, including accents
        ' such as the "À" here and in "Accueil".
        liste.Add(New EcranDefinition("Accueil", "À payer bientôt", "Toutes les échéances des prochains jours.",
            {"Date de début", "Date de fin", "Catégorie", "Compte", "Statut"},
            {"Échéance", "Bénéficiaire", "Catégorie", "Montant", "État"},
            {"Actualiser", "Ouvrir la facture", "Marquer payé", "PDF", "Excel"}))
        ' This entry has three labels in the first array and four in the second. Array lengths
        ' differ freely between entries, so no position in one array lines up with a position in
        ' another.
        liste.Add(New EcranDefinition("Accueil", "À faire aujourd’hui", "Les factures et démarches importantes du jour.",
            {"Date", "Priorité", "Statut"},
            {"Tâche", "Date limite", "Importance", "État"},
            {"Nouveau", "Terminer", "Reporter", "Supprimer", "PDF"}))

        ' ===== Factures et paiements =====
        liste.Add(New EcranDefinition("Factures et paiements", "Toutes mes factures", "Ajoutez, classez et retrouvez toutes vos factures.",
            {"Numéro de facture", "Bénéficiaire", "Objet", "Catégorie", "Montant (CHF)", "Devise", "Date de facture", "Date d’échéance", "Date prévue", "Compte à débiter", "Référence de paiement", "Statut", "Notes", "Document joint"},
            {"N°", "Bénéficiaire", "Objet", "Montant", "Échéance", "Statut"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' This title matches, character for character, the "Ajouter une facture" action on the
        ' dashboard entry above. If the two are meant to correspond, both texts must change
        ' together. The "Lire une QR-facture" action here relates in wording to the QR-factures
        ' suisses screen further down.
        liste.Add(New EcranDefinition("Factures et paiements", "Ajouter une facture", "Un formulaire simple pour préparer une nouvelle facture.",
            {"Bénéficiaire", "Objet du paiement", "Montant (CHF)", "Date d’échéance", "Catégorie", "Fréquence", "Compte bancaire", "Numéro de référence", "Document joint", "Notes"},
            {"Date", "Bénéficiaire", "Objet", "Montant", "Statut"},
            {"Nouveau", "Enregistrer", "Joindre un document", "Lire une QR-facture", "Annuler"}))
        ' The first array has seven labels and the second has five. "Montant restant" in the first
        ' becomes "Reste à payer" in the second, so the two arrays are not required to use
        ' matching words for the same idea.
        liste.Add(New EcranDefinition("Factures et paiements", "Factures à payer", "Consultez les montants dus et leurs dates limites.",
            {"Date limite", "Bénéficiaire", "Catégorie", "Compte bancaire", "Priorité", "Montant restant", "Statut"},
            {"Échéance", "Bénéficiaire", "Reste à payer", "Priorité", "Statut"},
            {"Ouvrir", "Marquer payé", "Paiement partiel", "Reporter", "PDF", "Excel"}))
        ' "Annuler le règlement" is an action label distinct from the plain "Annuler" used on the
        ' add-invoice entry. Code that compares button text must use the full string.
        liste.Add(New EcranDefinition("Factures et paiements", "Paiements effectués", "Retrouvez tous les règlements déjà enregistrés.",
            {"Bénéficiaire", "Date de paiement", "Montant payé", "Compte débité", "Moyen de paiement", "Référence", "Justificatif", "Remarques"},
            {"Date", "Bénéficiaire", "Montant", "Compte", "Moyen", "Référence"},
            {"Nouveau", "Modifier", "Annuler le règlement", "Joindre un reçu", "PDF", "Excel"}))
        ' The labels describe an instalment calculation: total, amount already settled, new
        ' payment, and in the second array "Reste dû". For a total of 300 with 120 already
        ' settled, the remaining amount is 180. Only the labels are defined here; the arithmetic
        ' is not.
        liste.Add(New EcranDefinition("Factures et paiements", "Paiements partiels", "Suivez les règlements effectués en plusieurs fois.",
            {"Facture associée", "Montant total", "Montant déjà réglé", "Nouveau versement", "Date du versement", "Compte", "Notes"},
            {"Facture", "Montant initial", "Déjà payé", "Reste dû", "Statut"},
            {"Enregistrer un versement", "Modifier", "Supprimer", "PDF", "Excel"}))
        ' "Rappel avant (jours)" carries its unit inside the label, the same convention used by
        ' "Préavis (jours)" on the next entry and by the alert settings near the end.
        liste.Add(New EcranDefinition("Factures et paiements", "Paiements réguliers", "Loyer, assurances, abonnements et autres factures répétées.",
            {"Bénéficiaire", "Description", "Montant habituel", "Fréquence", "Première échéance", "Dernière échéance", "Compte", "Catégorie", "Rappel avant (jours)", "Actif"},
            {"Bénéficiaire", "Objet", "Montant", "Fréquence", "Prochaine date", "Actif"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' Apart from the title, this entry shares no label with "Paiements réguliers".
        ' Renewal-related wording such as "Prochain renouvellement" and "Préavis" appears only
        ' here.
        liste.Add(New EcranDefinition("Factures et paiements", "Abonnements et contrats", "Surveillez vos renouvellements et vos contrats.",
            {"Service", "Fournisseur", "Prix", "Périodicité", "Date de début", "Prochain renouvellement", "Fin du contrat", "Préavis (jours)", "Résiliation prévue", "Document"},
            {"Service", "Fournisseur", "Prix", "Renouvellement", "Préavis", "État"},
            {"Nouveau", "Modifier", "Signaler une résiliation", "Joindre un contrat", "PDF", "Excel"}))
        ' The first array lists the full "IBAN", while the second lists "IBAN masqué". This is the
        ' only place in the catalogue where the wording itself separates the stored value from a
        ' masked display.
        liste.Add(New EcranDefinition("Factures et paiements", "Bénéficiaires", "Enregistrez une seule fois les informations des destinataires.",
            {"Nom du bénéficiaire", "Type (personne/entreprise)", "Adresse", "Code postal", "Ville", "Pays", "Téléphone", "E-mail", "IBAN", "Banque", "Référence habituelle", "Catégorie", "Notes"},
            {"Nom", "Ville", "IBAN masqué", "Catégorie", "Nombre de factures"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' The longest description in the list names three input sources: image, PDF and clipboard.
        ' The first array starts with the file label, followed by the creditor, amount and
        ' reference labels.
        liste.Add(New EcranDefinition("Factures et paiements", "QR-factures suisses", "Lisez un Swiss QR Code depuis une image, un PDF ou le presse-papiers, vérifiez les données et créez une facture.",
            {"Fichier PDF ou image", "Nom du créancier", "IBAN ou QR-IBAN", "Montant", "Devise", "Référence QR", "Informations supplémentaires", "Date d’échéance"},
            {"Fichier", "Créancier", "Montant", "Référence", "Contrôle"},
            {"Choisir un fichier", "Lire le QR", "Vérifier les données", "Créer une facture", "Effacer"}))
        ' "Type (remboursement/avoir)" puts the allowed choices inside the label text, using the
        ' same slash pattern as "Type (personne/entreprise)" on the beneficiaries entry.
        liste.Add(New EcranDefinition("Factures et paiements", "Remboursements et avoirs", "Retours, corrections, notes de crédit et remboursements.",
            {"Tiers", "Facture liée", "Type (remboursement/avoir)", "Montant", "Date prévue", "Date reçue", "Compte", "Motif", "Document"},
            {"Date", "Tiers", "Nature", "Montant", "Statut"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' This is the last entry of the invoices section. The section string "Factures et
        ' paiements" appears in eleven consecutive entries, starting with "Toutes mes factures".
        liste.Add(New EcranDefinition("Factures et paiements", "Paiements contestés", "Conservez une trace des litiges et factures à vérifier.",
            {"Bénéficiaire", "Facture liée", "Montant contesté", "Raison", "Date de contestation", "Réponse attendue", "État du dossier", "Courrier joint"},
            {"Bénéficiaire", "Montant", "Ouverture", "Délai", "État"},
            {"Nouveau", "Modifier", "Ajouter une réponse", "Clôturer", "PDF"}))

        ' ===== Revenus et comptes =====
        liste.Add(New EcranDefinition("Revenus et comptes", "Tous mes revenus", "Salaires, rentes, allocations et autres rentrées d’argent.",
            {"Personne", "Source du revenu", "Type de revenu", "Montant net", "Montant brut", "Date prévue", "Date encaissée", "Compte de réception", "Répétition", "Notes"},
            {"Date", "Personne", "Source", "Montant", "Compte", "Statut"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' The income section uses "Périodicité" here and "Répétition" on the entry above. The
        ' payments section uses "Fréquence" for a similar idea, so these words are not
        ' interchangeable keys.
        liste.Add(New EcranDefinition("Revenus et comptes", "Revenus réguliers", "Planifiez les revenus qui reviennent automatiquement.",
            {"Source", "Personne", "Montant", "Périodicité", "Date du prochain versement", "Compte", "Date de fin", "État"},
            {"Personne", "Source", "Montant", "Périodicité", "Prochain versement", "État"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' "Compte principal" appears here as a field label. The same text is a label on the
        ' dashboard and on the household settings entry.
        liste.Add(New EcranDefinition("Revenus et comptes", "Mes comptes", "Comptes courants, épargne, cartes et espèces.",
            {"Nom du compte", "Établissement", "Type de compte", "Titulaire", "Devise", "IBAN", "Solde de départ", "Date du solde initial", "Compte principal", "Notes"},
            {"Compte", "Banque", "Type", "Devise", "Solde", "Titulaire"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' The second array splits money into separate "Entrée" and "Sortie" headings plus a
        ' running "Solde". The first array uses a single "Montant" with a "Type (entrée/sortie)"
        ' label instead.
        liste.Add(New EcranDefinition("Revenus et comptes", "Mouvements de comptes", "Recherchez toutes les entrées et sorties d’argent.",
            {"Compte", "Date", "Libellé", "Type (entrée/sortie)", "Montant", "Catégorie", "Bénéficiaire", "Référence bancaire", "Validé"},
            {"Date", "Compte", "Libellé", "Entrée", "Sortie", "Solde"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' Separate "Montant envoyé" and "Montant reçu" labels, plus "Frais" and "Devise", allow
        ' for two different amounts on one transfer. For example, 100 sent with 2 in fees could be
        ' shown as 98 received.
        liste.Add(New EcranDefinition("Revenus et comptes", "Transferts entre comptes", "Déplacez de l’argent sans comptabiliser deux dépenses.",
            {"Compte source", "Compte destination", "Montant envoyé", "Montant reçu", "Date", "Devise", "Frais", "Description"},
            {"Date", "Depuis", "Vers", "Envoyé", "Reçu"},
            {"Nouveau", "Enregistrer", "Modifier", "Supprimer", "PDF"}))
        ' This entry's action array is identical to that of most list-style entries: eight labels
        ' from "Nouveau" to "Excel". Changing that standard set means editing each entry
        ' separately, because no shared array is used.
        liste.Add(New EcranDefinition("Revenus et comptes", "Cartes de crédit", "Suivez vos achats et remboursements par carte.",
            {"Carte", "Compte associé", "Date de l’achat", "Commerçant", "Montant", "Date du relevé", "Date de prélèvement", "Statut", "Justificatif"},
            {"Date", "Carte", "Commerçant", "Montant", "Relevé", "Statut"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' The second array pairs "Montant banque" with "Montant logiciel" and a "Différence"
        ' heading. A bank amount of 50.00 against a recorded 48.50 would correspond to a
        ' difference of 1.50. Only the headings exist here.
        liste.Add(New EcranDefinition("Revenus et comptes", "Vérifier mes opérations", "Comparez les paiements enregistrés avec un relevé bancaire.",
            {"Compte", "Fichier de relevé", "Période", "Opération à rapprocher", "Facture associée", "Écart", "État"},
            {"Date", "Opération", "Montant banque", "Montant logiciel", "Différence", "État"},
            {"Importer un relevé", "Rechercher les correspondances", "Confirmer", "Ignorer", "PDF", "Excel"}))
        ' "Taux annuel (%)" keeps the percent sign in the label. This is the last entry of the
        ' income and accounts section.
        liste.Add(New EcranDefinition("Revenus et comptes", "Crédits et dettes", "Mensualités, intérêts et remboursements anticipés.",
            {"Organisme", "Nature de la dette", "Capital initial", "Capital restant", "Taux annuel (%)", "Mensualité", "Date de début", "Prochaine échéance", "Date de fin", "Document"},
            {"Dette", "Organisme", "Capital restant", "Mensualité", "Prochaine date"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))

        ' ===== Budget et calendrier =====
        liste.Add(New EcranDefinition("Budget et calendrier", "Mon budget mensuel", "Comparez vos dépenses avec votre budget.",
            {"Mois", "Année", "Catégorie", "Budget prévu", "Dépenses réalisées", "Reste disponible", "Notes"},
            {"Catégorie", "Prévu", "Réel", "Écart", "Utilisé (%)"},
            {"Nouveau", "Modifier", "Dupliquer le mois", "PDF", "Excel"}))
        ' The first array holds fourteen labels: "Année", "Catégorie", then the twelve months from
        ' "Janvier" to "Décembre" in calendar order. Any code that maps these by position to month
        ' numbers depends on that order, which matches the "Répartir sur 12 mois" action.
        liste.Add(New EcranDefinition("Budget et calendrier", "Budget annuel", "Préparez vos dépenses pour toute l’année.",
            {"Année", "Catégorie", "Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août", "Septembre", "Octobre", "Novembre", "Décembre"},
            {"Catégorie", "Annuel prévu", "Annuel réel", "Écart"},
            {"Nouveau", "Répartir sur 12 mois", "PDF", "Excel"}))
        ' The actions include navigation-style labels ("Aujourd’hui", "Mois précédent", "Mois
        ' suivant") instead of the usual create/edit set.
        liste.Add(New EcranDefinition("Budget et calendrier", "Calendrier", "Visualisez les paiements et revenus à venir.",
            {"Année", "Mois", "Type d’événement", "Compte", "Catégorie", "Afficher les rappels"},
            {"Date", "Événement", "Montant", "Type", "Statut"},
            {"Aujourd’hui", "Mois précédent", "Mois suivant", "Ouvrir", "PDF"}))
        ' The labels describe a projection: starting balance plus expected income minus expected
        ' payments gives "Solde prévu". For example, 2000 + 5000 − 4500 = 2500. "Horizon (mois)"
        ' states the unit in the label.
        liste.Add(New EcranDefinition("Budget et calendrier", "Prévisions de trésorerie", "Estimez ce qu’il restera après les prochaines échéances.",
            {"Date de départ", "Horizon (mois)", "Compte", "Solde actuel", "Revenus prévus", "Dépenses prévues", "Réserve minimale"},
            {"Date", "Solde début", "Revenus", "Paiements", "Solde prévu"},
            {"Recalculer", "Comparer les scénarios", "PDF", "Excel"}))
        ' The label "À réserver / mois" pairs with "Provision mensuelle" in the first array. An
        ' annual cost of 1200 spread over twelve months gives 100 per month. That figure is only
        ' implied by the labels.
        liste.Add(New EcranDefinition("Budget et calendrier", "Dépenses annuelles à prévoir", "Répartissez les grosses factures sur les mois à venir.",
            {"Dépense", "Catégorie", "Montant annuel", "Date d’échéance", "Provision mensuelle", "Compte de réserve"},
            {"Dépense", "Coût annuel", "À réserver / mois", "Échéance"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' "Manquant" in the second array corresponds to target minus saved. With a target of 3000
        ' and 1800 saved, 1200 is missing.
        liste.Add(New EcranDefinition("Budget et calendrier", "Objectifs d’épargne", "Préparez les vacances, achats et fonds d’urgence.",
            {"Nom de l’objectif", "Montant cible", "Montant déjà épargné", "Versement mensuel", "Date cible", "Compte d’épargne", "Description"},
            {"Objectif", "Cible", "Épargné", "Manquant", "Date cible"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' Only two people are modelled, with fixed "Personne 1" and "Personne 2" labels and a
        ' percentage share each. For a 200 expense split 60/40, the shares are 120 and 80. The
        ' second array has seven labels against nine in the first.
        liste.Add(New EcranDefinition("Budget et calendrier", "Dépenses partagées", "Répartissez équitablement les coûts entre les membres du ménage.",
            {"Dépense", "Personne 1", "Personne 2", "Part personne 1 (%)", "Part personne 2 (%)", "Payé personne 1", "Payé personne 2", "Déjà remboursé", "Reste à rembourser"},
            {"Dépense", "Montant", "Personne 1", "Personne 2", "Payé personne 1", "Payé personne 2", "Reste à rembourser"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' This is the last budget entry. Its actions include "Comparer" with no create/edit/save
        ' set, unlike most list-style entries.
        liste.Add(New EcranDefinition("Budget et calendrier", "Scénarios de budget", "Mesurez l’effet d’un changement de revenu ou de dépense.",
            {"Nom du scénario", "Revenus mensuels", "Loyer", "Assurances", "Autres dépenses", "Épargne souhaitée", "Date d’application"},
            {"Scénario", "Revenus", "Dépenses", "Épargne", "Disponible"},
            {"Nouveau", "Comparer", "Dupliquer", "Supprimer", "PDF", "Excel"}))

        ' ===== Documents et rapports =====
        liste.Add(New EcranDefinition("Documents et rapports", "Mes documents", "Archivez factures, reçus, contrats et attestations.",
            {"Nom du document", "Type de document", "Facture associée", "Bénéficiaire", "Date du document", "Catégorie", "Fichier", "Mots clés", "Notes"},
            {"Date", "Document", "Type", "Associé à", "Fichier"},
            {"Ajouter", "Choisir un fichier", "Ouvrir", "Renommer", "Supprimer", "Imprimer"}))
        ' "Format de page" and "Orientation" appear only in this entry. "Créer le PDF" differs
        ' from the short "PDF" action used elsewhere.
        liste.Add(New EcranDefinition("Documents et rapports", "Créer un PDF", "Générez un bilan ou une liste de paiements imprimable.",
            {"Type de rapport", "Date de début", "Date de fin", "Compte", "Catégorie", "Bénéficiaire", "Inclure les graphiques", "Inclure les justificatifs", "Format de page", "Orientation"},
            {"Modèle", "Période", "Filtres", "Dernière édition"},
            {"Prévisualiser", "Créer le PDF", "Imprimer", "Ouvrir le dossier"}))
        ' This entry offers both "Créer le fichier Excel" and "Créer CSV" as separate actions, and
        ' "Inclure les formules" as a field.
        liste.Add(New EcranDefinition("Documents et rapports", "Exporter vers Excel", "Préparez vos tableaux de paiement et budgets dans Excel.",
            {"Feuilles à exporter", "Période", "Compte", "Catégorie", "Inclure les graphiques", "Inclure les formules", "Nom du fichier", "Dossier de destination"},
            {"Feuille", "Lignes", "Période", "État"},
            {"Prévisualiser", "Créer le fichier Excel", "Créer CSV", "Ouvrir le dossier"}))
        ' The import labels cover encoding, CSV separator, header row and duplicate handling. They
        ' describe options only; no import logic is defined in this file.
        liste.Add(New EcranDefinition("Documents et rapports", "Importer des données", "Préparez les importations depuis CSV, Excel ou relevés.",
            {"Type de fichier", "Fichier à importer", "Encodage", "Séparateur CSV", "Ligne d’en-tête", "Gestion des doublons", "Compte cible", "Catégorie par défaut"},
            {"Ligne", "Date", "Libellé", "Montant", "Contrôle"},
            {"Choisir le fichier", "Prévisualiser", "Vérifier", "Importer", "Annuler"}))
        ' This entry closes the documents section and uses "Année" in both the field and column
        ' arrays.
        liste.Add(New EcranDefinition("Documents et rapports", "Archives annuelles", "Retrouvez vos documents et rapports année après année.",
            {"Année", "Type de document", "Catégorie", "Bénéficiaire", "Recherche"},
            {"Date", "Document", "Catégorie", "Année", "Emplacement"},
            {"Ouvrir", "PDF", "Excel", "Imprimer"}))

        ' ===== Statistiques =====
        liste.Add(New EcranDefinition("Statistiques", "Vue générale", "Graphiques des revenus, dépenses et soldes.",
            {"Période", "Ménage", "Compte", "Afficher revenus", "Afficher dépenses"},
            {"Mois", "Revenus", "Dépenses", "Différence"},
            {"Actualiser", "PDF", "Excel"}))
        ' Each statistics entry uses a very short action array, "Actualiser", "PDF", "Excel", or
        ' "Comparer" in place of "Actualiser" on the annual comparison entry.
        liste.Add(New EcranDefinition("Statistiques", "Dépenses par catégorie", "Découvrez vos principaux postes de dépense.",
            {"Date de début", "Date de fin", "Compte", "Catégorie", "Type de graphique"},
            {"Catégorie", "Montant", "Part (%)", "Évolution"},
            {"Actualiser", "PDF", "Excel"}))
        ' "Intervalle" is the only field here beyond the account and date range, which makes this
        ' the smallest first array in the statistics section.
        liste.Add(New EcranDefinition("Statistiques", "Évolution des comptes", "Comparez les soldes et mouvements dans le temps.",
            {"Compte", "Date de début", "Date de fin", "Intervalle"},
            {"Date", "Compte", "Solde", "Variation"},
            {"Actualiser", "PDF", "Excel"}))
        ' The column labels "Année 1" and "Année 2" are generic and do not contain the years
        ' chosen in "Première année" and "Deuxième année".
        liste.Add(New EcranDefinition("Statistiques", "Comparaison annuelle", "Comparez les revenus et dépenses de différentes années.",
            {"Première année", "Deuxième année", "Catégorie", "Personne"},
            {"Catégorie", "Année 1", "Année 2", "Écart"},
            {"Comparer", "PDF", "Excel"}))
        ' "Taux (%)" as a heading next to "Dans les délais" and "En retard" suggests an on-time
        ' ratio. For example, 9 of 10 payments on time gives 90.
        liste.Add(New EcranDefinition("Statistiques", "Ponctualité des paiements", "Suivez les échéances respectées et les retards.",
            {"Période", "Bénéficiaire", "Catégorie", "Compte"},
            {"Mois", "Dans les délais", "En retard", "À régler", "Taux (%)"},
            {"Actualiser", "PDF", "Excel"}))

        ' ===== Paramètres et aide =====
        liste.Add(New EcranDefinition("Paramètres et aide", "Mon ménage", "Définissez les membres du foyer et les réglages généraux.",
            {"Nom du ménage", "Adresse", "Code postal", "Ville", "Pays", "Devise de référence", "Début de l’exercice", "Personnes du foyer"},
            {"Personne", "Rôle", "Compte principal", "Actif"},
            {"Enregistrer", "Ajouter une personne", "Modifier", "Supprimer"}))
        ' "Type (dépense/revenu)" and "Catégorie parente" suggest categories can form a hierarchy
        ' of one type each. Nothing here enforces that.
        liste.Add(New EcranDefinition("Paramètres et aide", "Catégories", "Personnalisez les types de dépenses et revenus.",
            {"Nom de la catégorie", "Type (dépense/revenu)", "Catégorie parente", "Couleur", "Budget par défaut", "Actif"},
            {"Catégorie", "Type", "Groupe", "Couleur", "État"},
            {"Nouveau", "Enregistrer", "Modifier", "Dupliquer", "Supprimer", "Imprimer", "PDF", "Excel"}))
        ' Several labels carry units: days for both reminders and "CHF" for the low-balance
        ' threshold. "Notifications Windows" names the platform directly in the label.
        liste.Add(New EcranDefinition("Paramètres et aide", "Alertes et rappels", "Choisissez quand afficher les échéances importantes.",
            {"Rappel avant échéance (jours)", "Deuxième rappel (jours)", "Alertes de retard", "Alerte de solde faible", "Seuil de solde (CHF)", "Notifications Windows", "Rappel des abonnements"},
            {"Alerte", "Délai", "Activée", "Dernière notification"},
            {"Enregistrer", "Tester un rappel", "Réinitialiser"}))
        ' "Nombre de versions à conserver" and "Chiffrer les sauvegardes" are only labels. The
        ' second array lists "Taille" and "Résultat" for each backup row.
        liste.Add(New EcranDefinition("Paramètres et aide", "Sauvegarder et restaurer", "Protégez vos factures et documents importants.",
            {"Dossier de sauvegarde", "Sauvegarde automatique", "Nombre de versions à conserver", "Chiffrer les sauvegardes", "Dossier de restauration"},
            {"Date", "Fichier", "Taille", "Type", "Résultat"},
            {"Sauvegarder maintenant", "Choisir un dossier", "Vérifier une sauvegarde", "Restaurer"}))
        ' The action array holds only two labels. Array lengths in this list run from one element
        ' up to fourteen.
        liste.Add(New EcranDefinition("Paramètres et aide", "Affichage et langues", "Ajustez l’application à votre écran.",
            {"Langue", "Devise principale", "Format des dates", "Séparateur des milliers", "Taille de police", "Zoom de l’interface", "Démarrer en plein écran", "Mémoriser la fenêtre"},
            {"Paramètre", "Valeur", "Description"},
            {"Enregistrer", "Restaurer les valeurs par défaut"}))
        ' The field labels include a password and its confirmation as plain strings. Whether those
        ' inputs are masked depends on code outside this catalogue.
        liste.Add(New EcranDefinition("Paramètres et aide", "Sécurité et confidentialité", "Protégez l’accès aux informations du ménage.",
            {"Mot de passe principal", "Confirmation du mot de passe", "Verrouillage après (minutes)", "Confidentialité des exports", "Mot de passe des sauvegardes", "Historique des modifications"},
            {"Événement", "Date", "Utilisateur", "Description"},
            {"Enregistrer", "Verrouiller", "Voir le journal"}))
        ' The final entry has a single action label, "Consulter l'aide". It is written with a
        ' straight apostrophe, while most other labels use the typographic one (’), so
        ' exact-string comparisons must use the character as it appears in each label.
        liste.Add(New EcranDefinition("Paramètres et aide", "Aide et guide utilisateur", "Toutes les explications pour utiliser Paiements Pro.",
            {"Rechercher une aide", "Rubrique", "Version du logiciel", "Dossier des guides PDF"},
            {"Sujet", "Explication", "Lien vers le panneau"},
            {"Consulter l'aide"}))

        ' The list is returned in insertion order, starting with the dashboard and ending with the
        ' help screen.
        Return liste
    End Function

End Module
