''' <summary>
''' Controls are built in the designer partial; both meal labels start hidden.
''' </summary>
Partial Friend Class frmMAIN

End Class
