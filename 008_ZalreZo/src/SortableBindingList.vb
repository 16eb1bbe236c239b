' The list of tags read from a Logix/classic export (OASOneClick). It is a BindingList: the import
' only adds, counts and indexes the tags it read.
Friend Class SortableBindingList(Of T)
    Inherits System.ComponentModel.BindingList(Of T)
End Class
