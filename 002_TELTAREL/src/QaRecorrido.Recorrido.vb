''' <summary>
''' Declares a class with no members, visible only within its own assembly.
''' </summary>
Friend Class QaRecorridoAncla

End Class
