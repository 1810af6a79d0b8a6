' Keeps a single tree node reference that all code reads and writes through one shared field.
Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class LoadLastGeneratedReportName
      ''' <summary>
      ''' Starts as Nothing, so readers must check for Nothing before using the node.
      ''' </summary>
      Public Shared lastSelectedReportName As TreeNode = Nothing

End Class
