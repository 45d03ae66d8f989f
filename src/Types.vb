''' <summary>
''' Legt die Checkart für die Validierung fest
''' </summary>
''' <remarks>ctNone: keine Prüfung, ctCheck: Basis-Prüfung, ctStrong: Streng</remarks>
Public Enum CheckTyp
    ''' <summary>
    ''' Values run 0, 1 and 2 in declaration order, and ctNone is the default. Any comparison
    ''' such as "at least ctCheck" depends on this order.
    ''' </summary>
    ctNone
    ctCheck
    ctStrong
End Enum

''' <summary>
''' Bestimmt die Herkunft des Datums und die Ausgabe
''' </summary>
Public Enum DateMode
    ''' <summary>
    ''' MSF: String -> Date /// Date -> MSF
    ''' </summary>
    Msf
    ''' <summary>
    ''' NSF: String -> Date /// Date -> NSF
    ''' </summary>
    Nsf
    ''' <summary>
    ''' Es wird die SPEZ Freie Version verwendet
    ''' </summary>
    ''' <remarks>sffree: SMALL: String- > Date /// Date - > MSF</remarks>
    sffree
End Enum

''' <summary>
''' Typen der Versionsänderung
''' </summary>
Public Enum DataCondType
    ''' <summary>
    ''' dctNew is 0, so a DataCondType that has not been set means a new record, not dctNone.
    ''' dctNone is 3 because it comes last.
    ''' </summary>
    dctNew
    dctChange
    dctDelete
    'Hinweis: nur für das Interface
    dctNone
End Enum

''' <summary>
''' Art der Auswahl: ausschließen, einschließen oder ausschließlich
''' </summary>
Public Enum FTSelect
    ''' <summary>
    ''' Excl is 0 and is the default of an unset FTSelect.
    ''' </summary>
    Excl
    Incl
    Only
End Enum

''' <summary>
''' Legt den bei Meldungen zu verwendenden Ikonentyp fest.
''' </summary>
Public Enum MsgType
    ''' <summary>
    ''' Eine Information
    ''' </summary>
    mtInfo
    ''' <summary>
    ''' Ein Fehler
    ''' </summary>
    mtError
    ''' <summary>
    ''' Eine Warnung
    ''' </summary>
    mtWarning
    ''' <summary>
    ''' Eine Nachricht
    ''' </summary>
    mtNachricht
    ''' <summary>
    ''' Standard
    ''' </summary>
    mtDefault
End Enum

''' <summary>
''' ipNone is 0 and so is the default position. ipRightL is appended as 5, so the values of the
''' other members stay as they are.
''' </summary>
Public Enum IPPosition
    ipNone
    ipLeft
    ipRight
    ipTop
    ipBottom
    ipRightL
End Enum

''' <summary>
''' kstbAll is 0 and is the default of an unset selection.
''' </summary>
Public Enum kss_SelTypBuch
    kstbAll
    kstbBuch
    kstbNot
End Enum

''' <summary>
''' Kontokreuzungstypen
''' </summary>
Public Enum GroupKind
    ''' <summary>
    ''' Cost is 0 and Group is 1. Cost is the default.
    ''' </summary>
    Cost
    Group
End Enum

''' <summary>
''' Kontoerweiterung der Buchung
''' </summary>
Public Enum ktBuchung
    ''' <summary>
    ''' CostGroup is 0 and is the default extension.
    ''' </summary>
    CostGroup
    CostCenter
    ''' <summary>
    ''' ktbLast is 2, the count of the members above it. A member inserted above it raises this
    ''' value by one.
    ''' </summary>
    ktbLast
End Enum

''' <summary>
''' Status globaler Lizenzprüfungen und globale Zeitrechenbasis
''' </summary>
Public Enum LicStatus
    ''' <summary>
    ''' Ok is 0, the default of any LicStatus field that has not been set, so an unset status
    ''' reads as passed. Keep Ok first unless every such field is assigned explicitly.
    ''' </summary>
    Ok                      'globaler StartStatus und Lizenz-Check bestanden
    lstNoKey                'globaler StartStatus: kein DALTETECKey gefunden
    lstNoModule
    lstCntClients
    lstCntTerm
    lstCntPers
End Enum

''' <summary>
''' Ausgabeeinheit zum Verarbeitungszeitpunkt
''' </summary>
Public Enum TimeUnit
    ''' <summary>
    ''' Units run from 0 for milliseconds to 3 for days. Inserting a unit in between shifts the
    ''' values of every later member.
    ''' </summary>
    tuMilliSeconds
    tuMinutes
    tuHours
    tuDays
End Enum

''' <summary>
''' Definiert mögliche Quellen für Kathen, Kreise und Zusatzfelder
''' </summary>
Public Enum kss_SourceType
    ''' <summary>
    ''' Database is 0 and so is the default source.
    ''' </summary>
    Database
    kstListe
End Enum

''' <summary>
'''  Definiert die internen Variablentypen
''' </summary>
''' <remarks>
''' Alle externen Variablentypen werden aufgrund der Flexibilität durch die Grunddatenbankklasse
''' auf diese internen Typen abgebildet.
''' </remarks>
Public Enum VariType
    ''' <summary>
    ''' Es handelt sich um einen String/Text
    ''' </summary>
    vtString
    ''' <summary>
    ''' Es handelt sich um eine Nummer
    ''' </summary>
    vtNumeric
    ''' <summary>
    ''' Es handelt sich um einen Integer als Ganzzahl-Typ
    ''' </summary>
    vtInteger
    ''' <summary>
    ''' Es handelt sich um eine komplexe Zahl
    ''' </summary>
    vtDouble
    ''' <summary>
    ''' Es handelt sich um einen Boolean- Wert
    ''' </summary>
    vtBoolean
    ''' <summary>
    ''' Es handelt um ein BLOB
    ''' </summary>
    vtBlob
    ''' <summary>
    ''' Es handelt sich um ein Datum
    ''' </summary>
    vtDate
    ''' <summary>
    ''' Es handelt sich um eine Datum/Zeit- Kombination
    ''' </summary>
    vtDateTime
    ''' <summary>
    ''' Es handelt sich um eine Zeit- Angabe
    ''' </summary>
    vtTime
    ''' <summary>
    ''' Es handelt sich um einen Verweis auf ein Bild/Image
    ''' </summary>
    vtImage
    ''' <summary>
    ''' Wird als Platzhalter verwendet
    ''' </summary>
    vtVoid
End Enum

''' <summary>
''' Definiert den Zeitmodus der über die Sollzeit gerechnet werden soll
''' </summary>
Public Enum t945Modus

    ''' <summary>
    ''' Modus auf Tagesbasis
    ''' </summary>
    Tag
    ''' <summary>
    ''' Modus auf Monatsbasis
    ''' </summary>
    Monat
    ''' <summary>
    ''' Modus auf Jahresbasis
    ''' </summary>
    Jahr
End Enum

''' <summary>
''' Definiert den zu verwendetenden Zeitmodus der über die Haupt-Soll-Zeit gerechnet
''' werden soll
''' </summary>
Public Enum t918Zeit

    ''' <summary>
    ''' Rechnen über die Haupt-Soll-Zeit 
    ''' </summary>
    Sollzeit
    ''' <summary>
    ''' Rechnen über die Haupt-Normal-Zeit
    ''' </summary>
    Normalzeit
    ''' <summary>
    ''' Rechnet ausgehend von der Haupt-Soll-Zeit, über die in der Historie des
    ''' Arbeitstägliche Überträge festgelegte Zeit
    ''' </summary>
    None
End Enum

''' <summary>
''' None is 0 and so is the default when no change mode is set.
''' </summary>
Public Enum kszmChange
    None
    zmcMonat
    zmcToday
    zmcEntry
End Enum

''' <summary>
''' Definiert die Buchungsart
''' </summary>
Public Enum BookingKind
    ''' <summary>
    ''' Eine Saldo-Buchung
    ''' </summary>
    Saldo
    ''' <summary>
    ''' Eine normale Buchung
    ''' </summary>
    Buchung
    ''' <summary>
    ''' keine Vorgabe
    ''' </summary>
    undefined
End Enum

''' <summary>
''' Übersicht über die Art der Urlaubskonten
''' </summary>
Public Enum LeaveEntryKind
    ''' <summary>
    ''' Saldo des Vorjahres
    ''' </summary>
    ulaSaldoVorjahr
    ''' <summary>
    ''' Saldo aus Tarif
    ''' </summary>
    ulaSaldoTarif
    ''' <summary>
    ''' Saldo für behinderte Menschen
    ''' </summary>
    ulaSaldoBeh
    ''' <summary>
    ''' Sonderurlaubssaldo
    ''' </summary>
    ulaSaldoSonder
    ''' <summary>
    ''' genommen
    ''' </summary>
    ulaGenommen
    ''' <summary>
    ''' Korrekturwert
    ''' </summary>
    ulaKorrektur
    ''' <summary>
    ''' ausbezahlt
    ''' </summary>
    Paid
    ''' <summary>
    ''' verfallen
    ''' </summary>
    ulaVerfallen
    ''' <summary>
    ''' keine Vorgabe
    ''' </summary>
    ulaundefined
End Enum

''' <summary>
''' These values do not match LeaveEntryKind by number. For example, ulkundefined is 5 while
''' ulaundefined is 8, and PriorYear is 0 like ulaSaldoVorjahr. Map the two enums by name, not
''' by integer cast.
''' </summary>
Public Enum LeaveCategory
    PriorYear
    ulkTarif
    ulkBehindert
    ulkSonder
    Unpaid
    ulkundefined
End Enum

''' <summary>
''' Die Art der Anzeige
''' </summary>
Public Enum ksShowControl

    ''' <summary>
    ''' Modale Anzeige
    ''' </summary>
    zmModal
    ''' <summary>
    ''' Anzeige im ShowControl
    ''' </summary>
    zmShow
    ''' <summary>
    ''' Allein
    ''' </summary>
    zmAlone
End Enum

''' <summary>
''' Typenkennung für die Unterdrückung von Meldungen
''' </summary>
Public Enum MsgSuppress
    ''' <summary>
    ''' keine Unterdrückung
    ''' </summary>
    NoSuppress
    ''' <summary>
    ''' Unterdrückung
    ''' </summary>
    Suppress
    ''' <summary>
    ''' automatische Unterdrückung
    ''' </summary>
    Auto
End Enum
