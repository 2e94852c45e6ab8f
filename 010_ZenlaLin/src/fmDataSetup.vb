' Declares fmDataSetup, importing WPF interop hosting; no members here.
Imports System.Windows.Forms.Integration

Public Class fmDataSetup


End Class
