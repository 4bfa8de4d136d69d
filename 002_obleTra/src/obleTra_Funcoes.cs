/*
 * Declares the dual COM interface through which clients reach the obleTra class's certificate
 * lookup and XML signing methods.
 */
using System;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;

namespace obleTra
{
	[System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)]
	[System.Runtime.InteropServices.Guid("FF41A7CA-C976-4395-95CA-2BE6140E9FA6")]
	public interface obleTra_Funcoes
	{ 
        /// <summary>
        /// In obleTra, a name of a single space opens a selection dialog, and no match gives an
        /// empty certificate rather than null.
        /// </summary>
        X509Certificate2 Busca_X509( string Nome );
        
		string Busca_Nome_X509( );

		string Assinar_Elementos_XML(string Ds_Arquivo, string Ds_Nome_Arquivo, string Ds_Nome_Certificado, string Diretorio,  string ParentElementName, string ElementName, string AttributeName, int Cd_Referencia);
		
		/// <summary>
		/// In obleTra, errors come back as an empty string or an exception message rather than
		/// being thrown.
		/// </summary>
		string Assinar_XML(string Ds_Arquivo, string Ds_Nome_Arquivo, string Ds_Nome_Certificado, string Diretorio, int Cd_Referencia);

	}
}
