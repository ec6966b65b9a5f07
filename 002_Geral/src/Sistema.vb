''' <summary>
''' Created by the programs when they connect; holds nothing yet.
''' </summary>
Public Class Sistema

End Class
