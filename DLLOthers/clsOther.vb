' clsImage only creates this class (field GV) and calls none of its members.
Public Class clsOther

End Class
