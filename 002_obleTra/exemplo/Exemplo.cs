using System;
using System.IO;

namespace Exemplo
{
	/// <summary>
	/// Example host for 002: does the caller's part and prints what the component returns.
	///   assinar   file subject 0|1                    Assinar_XML (0 batch, 1 cancellation)
	///   elementos file subject parent element attribute  Assinar_Elementos_XML
	///   nome                                         Busca_Nome_X509()
	/// A subject of " " opens the certificate picker.
	/// </summary>
	static class Programa
	{
		static void Main(string[] argumentos)
		{
			obleTra.obleTra Funcoes = new obleTra.obleTra();
			switch (argumentos.Length > 0 ? argumentos[0] : "")
			{
				case "assinar":
					Console.WriteLine(Funcoes.Assinar_XML(File.ReadAllText(argumentos[1]), Path.GetFileName(argumentos[1]), argumentos[2], "Assinadas", int.Parse(argumentos[3])));
					break;
				case "elementos":
					Console.WriteLine(Funcoes.Assinar_Elementos_XML(File.ReadAllText(argumentos[1]), Path.GetFileName(argumentos[1]), argumentos[2], "Assinadas", argumentos[3], argumentos[4], argumentos[5], 0));
					break;
				case "nome":
					Console.WriteLine(Funcoes.Busca_Nome_X509());
					break;
				default:
					Console.WriteLine("uso: assinar arquivo certificado 0|1 | elementos arquivo certificado pai elemento atributo | nome");
					break;
			}
		}
	}
}
