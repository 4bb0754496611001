''' <summary>
''' Controls are built in the designer partial; both meal labels start hidden.
''' </summary>
Friend Class frmMAIN

End Class
