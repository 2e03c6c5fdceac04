' Declares ProjectSettings, a public class with no members.
Imports System.Windows.Forms

Public Class ProjectSettings


End Class
