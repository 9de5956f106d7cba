''' <summary>
''' Eén-actie-commando dat door <see cref="UndoRedoManager"/> wordt bewaard
''' voor undo- en redo-ondersteuning.
''' </summary>
Public Interface IEditorCommand
    ''' <summary>
    ''' Kort, gebruikerstoegewezen label (bijv. "Verwijder opmerking") bruikbaar
    ''' voor toekomstig item in de Bewerken menu.
    ''' </summary>
    ReadOnly Property Description As String

    ''' <summary>Maak dit commando ongedaan.</summary>
    Sub Undo()

    ''' <summary>Voer dit commando opnieuw uit (of "do" de eerste keer).</summary>
    Sub Redo()
End Interface
