using System;
using System.Xml;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;

namespace obleTra
{
	/// <summary>
	/// COM-visible class that exposes no class interface of its own, so COM clients reach its
	/// members only through the dual obleTra_Funcoes interface.
	/// </summary>
	[System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
	[System.Runtime.InteropServices.GuidAttribute("A9BE68E9-2102-4344-B98E-D979302FF690")]
	public class obleTra:obleTra_Funcoes
	{
		// ***********************************************************
		// *** Esta função tem como Objetivo retorna objeto X509.
		// *** Ds_Nome_Certificado = " " para dialog de seleção.
		// *** Ds_Nome_Certificado = Nome do Certificado para Buscar.
		// ***********************************************************
		public X509Certificate2 Busca_X509(string Ds_Nome_Certificado)
		{   
			// ***************************
			// *** Inicializa Objetos. ***
			// *************************** 
			X509Certificate2 Cert = new X509Certificate2();

			// ********************************
			// *** Busca Certificado no STR ***
			// ********************************   
			try
			{	
				// Searches the current user's personal store. OpenExistingOnly means the store is
				// never created if it is absent.
				X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
				store.Open(OpenFlags.OpenExistingOnly);
        
				X509Certificate2Collection coll = new X509Certificate2Collection(store.Certificates);  
				// coll2 holds the time-valid certificates, so expired ones are never offered or
				// chosen.
				X509Certificate2Collection coll2 = new X509Certificate2Collection(coll.Find(X509FindType.FindByTimeValid,DateTime.Now,false));
				// Only certificates whose key usage includes DigitalSignature are offered or
				// matched.
				X509Certificate2Collection collection = new X509Certificate2Collection(coll2.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature,false));
                				
				// **********************************************
				// *** Verifica Nome do Certificado Toda String *
				// **********************************************			  
				if (Ds_Nome_Certificado == " ")
				{
					// A single space, not an empty string, opens the selection dialog. Cancelling
					// the dialog leaves the result empty.
					X509Certificate2Collection scollection = new X509Certificate2Collection(X509Certificate2UI.SelectFromCollection(collection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection));
					if (scollection.Count == 0)
					{
						// With no match, the certificate returned is still a non-null object with
						// no data: callers check its Handle as well.
						Cert.Reset();
					} 
					else 
					{
						Cert = scollection[0];
					}					
				}
				else
				{
					// The subject must match the full distinguished name as text. Any match is
					// taken and the first one is used.
					X509Certificate2Collection scollection = new X509Certificate2Collection(collection.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado,false));
					if (scollection.Count == 0) 
					{
						Cert.Reset();
					} 
					else 
					{
						Cert = scollection[0];
					}										
				}
				store.Close();
				return Cert;
			}
			catch(Exception)
			{
				// Any failure returns the empty certificate rather than throwing, so COM callers
				// get no error detail.
				return Cert;
			}
		}
		
		/// <summary>
		/// Returns the subject distinguished name of the chosen certificate, which can be passed
		/// back later as Ds_Nome_Certificado. Returns "" on cancel, and the exception message on
		/// failure.
		/// </summary>
		public string Busca_Nome_X509() 
		{
			X509Certificate2 Cert = new X509Certificate2(); 

			try
			{   
				// **************************
				// *** Buscar Certificado ***
				// **************************
				X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
				X509Certificate2Collection MyCollection;   
				X509Certificate2Collection scollection = null;

				store.Open(OpenFlags.OpenExistingOnly);     
				MyCollection = store.Certificates;
				X509Certificate2Collection coll2 = MyCollection.Find(X509FindType.FindByTimeValid,DateTime.Now,false); 

				X509Certificate2Collection collection = coll2.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature,false);
				scollection = X509Certificate2UI.SelectFromCollection(collection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection);
				if (scollection.Count==0)
				{
					Cert.Reset();
					return("");
				}
				Cert = scollection[0];
				return(  Cert.SubjectName.Name);
			}
			catch(Exception Exc)
			{
				// Error text comes back on the same channel as a valid name, so callers cannot
				// tell them apart by type.
				return(Exc.Message);
			}
		}

		/// <summary>
		/// Signs every ParentElementName element separately. The signature references the last
		/// ElementName descendant through its AttributeName value and is appended as the parent's
		/// final child. Returns the signed XML, "", or an exception message.
		/// </summary>
		public string Assinar_Elementos_XML(string Ds_Arquivo, string Ds_Nome_Arquivo, string Ds_Nome_Certificado, string Diretorio, string ParentElementName, string ElementName, string AttributeName, int Cd_Referencia  ) 
		{
			// ***************************
			// *** Inicializa Objetos. ***
			// *************************** 
			X509Certificate2 Cert = new X509Certificate2();

			try
			{
				Cert = Busca_X509(Ds_Nome_Certificado);

				string Subject = "";

				if (Cert!=null && Cert.Handle!=IntPtr.Zero) 
				{
					Subject=Cert.Subject.ToString();                  
					// ********************************
					// *** Buscar Certificado no STR ***
					// ********************************
					X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
					store.Open(OpenFlags.OpenExistingOnly);
             
					X509Certificate2Collection coll = new X509Certificate2Collection(store.Certificates);  
					// Looks the selected certificate up again by subject text. The result is only
					// used to return "" when nothing is found; signing uses Cert itself.
					X509Certificate2Collection collection = new X509Certificate2Collection(coll.Find(X509FindType.FindBySubjectDistinguishedName, Subject, false));   

					if (collection.Count == 0) 
					{
						return "";
					}         

					// *************************
					// *** Assinar elementos ***
					// *************************
					XmlDocument doc = new XmlDocument();
					doc.LoadXml(Ds_Arquivo);
         
					// Instancia objetos para assinar arquivo
					XmlElement parentElement = null;
					XmlElement element = null;
					string id = null;

					SignedXml signedXml = null;
					RSACryptoServiceProvider signingKey = null;
         
					// Obtém a chave para assinatura do arquivo de certificado
					signingKey = (RSACryptoServiceProvider)Cert.PrivateKey;
       
					KeyInfo KeyInfo = new KeyInfo();                 				                                                                                
					KeyInfo.AddClause(new KeyInfoX509Data(Cert)); 
					// ************************
					// *** Implementa as assinaturas 
					// ************************
					foreach (XmlElement elementParent in doc.GetElementsByTagName(ParentElementName)) 
					{
						parentElement = elementParent;
						// Takes the last match under this parent. A parent with no match gives
						// index -1, and the resulting exception message becomes the return value.
						element = (XmlElement) parentElement.GetElementsByTagName(ElementName)[parentElement.GetElementsByTagName(ElementName).Count-1];                  
                  
						// Obtém o URI
						id = element.Attributes.GetNamedItem(AttributeName).Value;

						// Instancia o objeto que assina o arquivo.
						signedXml = new SignedXml(element);
						signedXml.SigningKey = signingKey;
						signedXml.KeyInfo = KeyInfo;
                  
						Reference reference = new Reference();
						reference.Uri = "#" + id;                                                                                                       
						// The enveloped transform excludes the Signature element from the digest,
						// so appending it afterwards does not invalidate the signature. C14N
						// without comments must match what the verifier expects.
						reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
						reference.AddTransform(new XmlDsigC14NTransform(false));		  
						signedXml.AddReference(reference);

						signedXml.ComputeSignature();
                  					                  
						// Inclui a assinatura no documento XML, ANTES do fechamento da tag do documento
						parentElement.AppendChild(doc.ImportNode(signedXml.GetXml(), true));
					}
					return (doc.OuterXml);
				}
				else
				{
					return ("");
				}
			}
			catch (Exception ERRO)
			{
				return ERRO.Message;
			}                  
		}               

		/// <summary>
		/// Cd_Referencia 0 signs an RPS batch (LoteRps inside EnviarLoteRpsEnvio) and 1 a
		/// cancellation request. Any other value leaves the tags empty, so the reference URI is "".
		/// </summary>
		public string Assinar_XML(string Ds_Arquivo, string Ds_Nome_Arquivo, string Ds_Nome_Certificado, string Diretorio, int Cd_Referencia  ) 
		{
			//Inicializa Variaveis
			X509Certificate2 Cert = new X509Certificate2();
			string Tag = "";
			string Tagid = "";
			try
			{
				if (Cd_Referencia==0)
				{
					Tag="EnviarLoteRpsEnvio";
					Tagid="LoteRps";
				}
				if (Cd_Referencia==1)
				{  
					Tag="Pedido";
					Tagid="InfPedidoCancelamento";
				}	

				Cert = Busca_X509(Ds_Nome_Certificado);
				string Subject = "";

				if (Cert!=null && Cert.Handle!=IntPtr.Zero) 
				{
					Subject=Cert.Subject.ToString(); 
                 
					// ********************************
					// *** Buscar Certificado no STR ***
					// ********************************
					X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
					store.Open(OpenFlags.OpenExistingOnly);
         
					X509Certificate2Collection coll = new X509Certificate2Collection(store.Certificates);  
					X509Certificate2Collection collection = new X509Certificate2Collection(coll.Find(X509FindType.FindBySubjectDistinguishedName, Subject, false));   
             
					if (collection.Count != 0) 
					{
						// ***********************
						// *** ASSINAR XML   *****
						// ***********************
						//Inicializa Classes para Assinar
						XmlDocument xmlDigitalSignature = new XmlDocument();
						RSACryptoServiceProvider signingKey = null;
						SignedXml signedXml = null;                   
						KeyInfo KeyInfo = new KeyInfo();

						//Carregando arquivo que será assinado digitalmente.
						xmlDigitalSignature.LoadXml( Ds_Arquivo );                                    
						//Obtendo a chave privada do certificado digital
						signingKey = (RSACryptoServiceProvider)Cert.PrivateKey;
						KeyInfo.AddClause(new KeyInfoX509Data(Cert));                                                                   
						//Criando o objeto que efetua a assinatura do arquivo XML
						signedXml = new SignedXml(xmlDigitalSignature);
						signedXml.SigningKey = signingKey;
						signedXml.KeyInfo = KeyInfo;

						// Declaração de variaveis
						XmlElement parentElement = null;
						XmlElement element = null;
						string id = null;
						string ref_id = "";

						//Verificando arquivo de envio XML
						foreach (XmlElement elementParent in xmlDigitalSignature.GetElementsByTagName(Tag)) 
						{
							parentElement = elementParent;
							// Only the Id found in the last matching Tag survives the loop, so a
							// single signature covers just one element.
							element = (XmlElement) parentElement.GetElementsByTagName(Tagid)[parentElement.GetElementsByTagName(Tagid).Count-1];
							id = element.Attributes.GetNamedItem("Id").Value;
							ref_id = "#" + id;    
						}

						Reference reference = new Reference();
						reference.Uri = ref_id;
						reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
						reference.AddTransform(new XmlDsigC14NTransform(false));
						signedXml.AddReference(reference);

						//Efetua a assinatura XML do arquivo passado.
						signedXml.ComputeSignature();

						//Obtendo a assinatura para acrescetntar ao XML que será enviado
						XmlElement xmlDigitalSignature2 = signedXml.GetXml();
						//Adicionar a assinatura ao XML
						xmlDigitalSignature.DocumentElement.AppendChild(xmlDigitalSignature.ImportNode(xmlDigitalSignature2, true));
						return (xmlDigitalSignature.OuterXml);
					}
				}
				return ("");
			}
			catch(Exception Exc)
			{
				return(Exc.Message);
			}
		}
	}
}
