-- Base vierge de Paiements Pro : sqlite3 PaiementsPro.sqlite < schema.sql
-- Montants en centimes entiers, dates 'yyyy-MM-dd'. AUTOINCREMENT : un id supprimé
-- n'est jamais réattribué, car références, rapprochements et fiches JSON le citent.

CREATE TABLE fiches (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    ecran TEXT NOT NULL,
    donnees TEXT NOT NULL,
    modifie_le TEXT
);

CREATE TABLE preferences (
    cle TEXT PRIMARY KEY,
    valeur TEXT
);

CREATE TABLE historique (
    id INTEGER PRIMARY KEY,
    horodatage TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,
    evenement TEXT NOT NULL,
    ecran TEXT NOT NULL,
    fiche_id INTEGER NOT NULL
);

CREATE TABLE banque_comptes (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    nom TEXT NOT NULL,
    etablissement TEXT NOT NULL DEFAULT '',
    iban TEXT NOT NULL DEFAULT '',
    devise TEXT NOT NULL,
    solde_initial INTEGER NOT NULL DEFAULT 0,
    date_initiale TEXT NOT NULL,
    actif INTEGER NOT NULL DEFAULT 1
);

-- source : 'manuel' (saisie directe), 'import', 'transfert', 'fiche', 'carte', 'credit',
-- 'remboursement', 'correction'. empreinte reste NULL hors import et paiements de fiche ;
-- UNIQUE fait ignorer une ligne de relevé déjà importée (INSERT OR IGNORE).
CREATE TABLE banque_mouvements (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    compte_id INTEGER NOT NULL,
    date_operation TEXT NOT NULL,
    libelle TEXT NOT NULL,
    montant INTEGER NOT NULL,
    categorie TEXT NOT NULL DEFAULT '',
    reference TEXT NOT NULL DEFAULT '',
    source TEXT NOT NULL DEFAULT 'manuel',
    empreinte TEXT UNIQUE,
    verifie INTEGER NOT NULL DEFAULT 0,
    exclu_solde INTEGER NOT NULL DEFAULT 0,
    rapproche_avec INTEGER,
    groupe_transfert TEXT
);

-- UNIQUE : une écriture ne peut être annulée qu'une fois.
CREATE TABLE banque_annulations (
    original_id INTEGER NOT NULL UNIQUE
);

CREATE TABLE facture_avoirs (
    remboursement_id INTEGER NOT NULL,
    facture_ecran TEXT NOT NULL,
    facture_id INTEGER NOT NULL,
    montant_centimes INTEGER NOT NULL
);
