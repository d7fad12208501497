' Keeps a stack of XML nodes as rows of a table shaped like the settings "StackEl" table, with
' Push handing each node to modAuto.AddToStack.
Option Explicit On


Imports System.Xml

Public Class StackColl
	Dim tblThis As System.Data.DataTable = Nothing

	Sub New()
		Try
			' Clone copies only the columns and constraints, so the stack starts empty.
			tblThis = modXML.tdlSettings.Tables("StackEl").Clone
		Catch ex As Exception
			HandleErr("StackColl/New error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
		End Try
	End Sub
	Sub Clear()
		Dim i As Integer
		Try
			With tblThis
				' Going from the last index down keeps the remaining indexes valid while rows are
				' deleted.
				For i = .Rows.Count - 1 To 0 Step -1
					.Rows(i).Delete() : System.Windows.Forms.Application.DoEvents()
				Next
			End With
		Catch ex As Exception
			HandleErr("StackColl/Clear error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
		End Try
	End Sub
	' Put the node on this stack, as modAuto.AddToStack does
	Sub Push(ByVal ndxThis As XmlNode)
		modAuto.AddToStack(ndxThis, tblThis)
	End Sub
End Class
