''' <summary>
''' Enum per i livelli di log, definisce la severità dei messaggi.
''' </summary>
Public Enum LogLevel
    ''' <summary>
    ''' Livello debug, messaggi per lo sviluppo.
    ''' </summary>
    Debug

    ''' <summary>
    ''' Livello info, messaggi informativi.
    ''' </summary>
    Info

    ''' <summary>
    ''' Livello warning, messaggi di avviso.
    ''' </summary>
    Warning

    ''' <summary>
    ''' Livello error, messaggi di errore.
    ''' </summary>
    [Error]
End Enum

''' <summary>
''' Enum che definisce i tipi di modalità di salvataggio:
''' Merged: mantiene i file uniti
''' Separate: mantiene i file separati.
''' </summary>
Public Enum SaveMode
    ''' <summary>
    ''' Modalità di salvataggio uniti.
    ''' </summary>
    Merged

    ''' <summary>
    ''' Modalità di salvataggio separati.
    ''' </summary>
    Separate
End Enum

''' <summary>
''' Enum per il tipo di relatore dello schermo.
''' Definisce i tipi supportati di screen reader per l'accessibilità.
''' </summary>
Public Enum ScreenReaderType
    ''' <summary>
    ''' Nessuno screen reader rilevato.
    ''' </summary>
    None

    ''' <summary>
    ''' Jaws.
    ''' </summary>
    JAWS

    ''' <summary>
    ''' Nvda.
    ''' </summary>
    NVDA

    ''' <summary>
    ''' Narrator.
    ''' </summary>
    Narrator
End Enum

''' <summary>
''' Values are implicit, 0 to 3 in declaration order. Inserting or reordering members changes
''' the number each name stands for.
''' </summary>
Public Enum TokenType
    Basic           ' Token standard come %g, %d
    DateTime        ' Token di data/ora come %true_d, %true_m
    Separator       ' Token separatori come \, -, _
    Custom          ' Testo libero senza marker
End Enum
