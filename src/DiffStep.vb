''' <summary>De operatie die wordt uitgepakt door een enkele tekstdifferentiestap.</summary>
Public Enum DiffOp
    ''' <summary>De regel is in beide versies verreist.</summary>
    Equal
    ''' <summary>De regel werd van de oude versie verwijderd.</summary>
    Delete
    ''' <summary>De regel werd aan de nieuwe versie toegevoegd.</summary>
    Insert
End Enum

''' <summary>
''' Een enkele stap uit het tekstverschil tussen twee versies.</summary>
Public Structure DiffStep
    ''' <summary>
    ''' OldIndex points into the old line list and NewIndex into the new one. Op determines which
    ''' index applies.
    ''' </summary>
    Public Op As DiffOp
    Public OldIndex As Integer
    Public NewIndex As Integer
End Structure
