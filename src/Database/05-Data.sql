-- ZenraVia.Articoli database: reference data, loaded last.

INSERT INTO Decodifica (Dominio, Codice, Descrizione) VALUES
    ('StatoAnagrafica', 1, 'Variato'), ('StatoAnagrafica', 2, 'Da cancellare'), ('StatoAnagrafica', 3, 'Cancellato'),
    ('StatoAnagrafica', 4, 'Nuovo'), ('StatoAnagrafica', 98, 'Var. non applicata'), ('StatoAnagrafica', 99, 'Var. applicata'),
    ('StatoAnagrafica', 998, 'Non trattato'), ('StatoAnagrafica', 999, 'Da verificare'),
    ('StatoOfferta', 0, 'Non attiva'), ('StatoOfferta', 1, 'Da attivare'), ('StatoOfferta', 2, 'Attiva'),
    ('StatoOfferta', 3, 'Attiva variata'), ('StatoOfferta', 4, 'Da disattivare'), ('StatoOfferta', 98, 'Non applicata');

-- The default price cluster: the one whose prices the lists show.
INSERT INTO ClusterPrezzi (Codice, Descrizione, FLDefault) VALUES ('SEDE', 'Sede', 1);
