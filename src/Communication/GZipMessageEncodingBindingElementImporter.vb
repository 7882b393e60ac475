' Plugs into WCF metadata import. When the imported policy carries the GZip encoding assertion,
' ImportPolicy marks it handled by removing it and adds a GZipMessageEncodingBinding element to
' the binding being built.
Imports System.ServiceModel.Description

Namespace Communication
Public Class GZipMessageEncodingBindingElementImporter
	Implements IPolicyImportExtension

	Private Sub ImportPolicy(ByVal importer As MetadataImporter, ByVal context As PolicyConversionContext) Implements IPolicyImportExtension.ImportPolicy
		If (importer Is Nothing) Then
			Throw New System.ArgumentNullException("importer")
		End If
		If (context Is Nothing) Then
			Throw New System.ArgumentNullException("context")
		End If
		Dim assertions = context.GetBindingAssertions()
		For Each assertion In assertions
			If (assertion.NamespaceURI = GZipMessageEncodingPolicyConstants.GZipEncodingNamespace) Then
				If (assertion.LocalName = GZipMessageEncodingPolicyConstants.GZipEncodingName) Then
					assertions.Remove(assertion)
					context.BindingElements.Add(New GZipMessageEncodingBinding())
					' Returning right after Remove keeps the For Each from continuing over the
					' changed collection, and only the first match is used.
					Return
				End If
			End If
		Next
	End Sub

End Class
End Namespace
