''' <summary>
''' Serializable record linking a guide title to a TVDB series id; Id "0" marks a title with no
''' match.
''' </summary>
<Serializable()> Public Class CCacheSerie
    Public Property Id As String = ""
    Public Property NameTvGuide As String = ""
    Public Property NameTvdb As String = ""
    Public Property Added As Date
End Class
