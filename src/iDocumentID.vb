''' <summary>
''' Implementers expose a single Long identifier and no other members.
''' </summary>
Public Interface IDocumentID

    Property DocumentID As Long 'UID For A Document Handler This Might Be A Batch ID

End Interface
