Imports System.Web.UI.WebControls

Partial Class _Header

	'''<summary>
	'''Link control.
	'''</summary>
	'''<remarks>
	'''Auto-generated field.
	'''To modify move field declaration from designer file to code-behind file.
	'''</remarks>
	Protected WithEvents Link As BulletLinkControl
End Class
