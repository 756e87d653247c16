''' <summary>
''' What UpdateSearchIndex does besides applying the pending updates.
''' </summary>
<Flags()>
Public Enum IndexingOptions
  None = 0
  ReCreate = 1
  Verify = 2
  Optimise = 4
End Enum
