''' <summary>
''' A change to one item, written by name in the updates file.
''' </summary>
Public Enum IndexUpdateOperation
  Add
  Update
  Delete
End Enum
