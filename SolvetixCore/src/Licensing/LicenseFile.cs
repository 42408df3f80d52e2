/*
 * Verifies an XML-signed license file and then exposes the attributes of its lic element. Check
 * loads the file, reads the embedded RSA public key and removes KeyInfo. It then verifies the
 * signature with that key and replaces the document with the signed object's content. GetProperty
 * reads that content only after Check has succeeded, so Check must be called first.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Xml;


namespace Solvetix.Core.Licensing
{
	public class LicenseFile
	{
		#region Protected members
		protected XmlDocument _xmlDoc = new XmlDocument();
		protected bool _isOK = false;
		#endregion

		#region Private members
		private XmlElement  _xmlSignature = null;
		private string _LicenseLocation = string.Empty;
		#endregion

		#region Public properties

		public string LicenseLocation
		{
			get {return _LicenseLocation;}
			set {_LicenseLocation = value;}
		}
		#endregion

		#region Public Methods

		/// <summary>
		/// Check signature
		/// </summary>
		public bool Check()
		{
			SignedXml signedXml = new SignedXml();
						
			// Load file
			_xmlDoc.XmlResolver = null;
			// Clearing XmlResolver before Load stops external resources referenced by the file
			// from being fetched.
			_xmlDoc.Load(this.LicenseLocation);

			// Get key
			XmlNodeList lstKey = _xmlDoc.GetElementsByTagName("RSAKeyValue");
			// The first RSAKeyValue element supplies the key; if there is none, xmlKey is null and
			// the next line throws.
			XmlElement xmlKey = lstKey[0] as XmlElement;
			string xmlKeyValue = xmlKey.OuterXml;
			// Remove key from file
			XmlNodeList lstKeyInfo = _xmlDoc.GetElementsByTagName("KeyInfo");
			XmlElement xmlKeyInfo = lstKeyInfo[0] as XmlElement;
			XmlElement xmlParent = xmlKeyInfo.ParentNode as XmlElement;
			// KeyInfo is removed before LoadXml, so verification uses the KeyInfo built from the
			// extracted key below.
			xmlParent.RemoveChild(xmlKeyInfo); 

			CspParameters cspParams = new CspParameters();
			// UseMachineKeyStore makes the provider use the machine key store instead of the
			// user's profile.
			cspParams.Flags = CspProviderFlags.UseMachineKeyStore;
			RSACryptoServiceProvider publicKeyProvider = new RSACryptoServiceProvider(cspParams);
			publicKeyProvider.FromXmlString(xmlKeyValue);
			KeyInfo keyInfo = new KeyInfo();
			keyInfo.AddClause(new RSAKeyValue((RSA)publicKeyProvider));
			signedXml.KeyInfo = keyInfo;

			signedXml.LoadXml(_xmlDoc.DocumentElement);
            
			AsymmetricAlgorithm publicKey = null;
			if (signedXml.CheckSignatureReturningKey(out publicKey)) 
			{
				_isOK = true;
				// On success, the document keeps only the inner XML of the signature's first
				// Object, and GetProperty looks there for lic.
				_xmlDoc.InnerXml = (signedXml.Signature.ObjectList[0] as DataObject).GetXml().InnerXml;
				_xmlSignature = signedXml.Signature.GetXml();
				return true;
			}
			else  
				return false;
		}

		/// <summary>
		/// Get a given property value, or empty string if does not exists
		/// </summary>
		/// <param name="name">Property Name</param>
		/// <returns>Property Value</returns>
		public string GetProperty(string name)
		{
			// Before a successful Check this returns an empty string. Afterwards, a missing
			// attribute makes Attributes[name] null, so reading Value throws.
			if (_isOK) 
				return _xmlDoc["lic"].Attributes[name].Value;
			else 
				return string.Empty;
			
		}
		#endregion

	}
}
