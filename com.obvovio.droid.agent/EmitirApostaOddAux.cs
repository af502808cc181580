/*
 * Extends EmitirApostaOdd with a change time defaulting ten days back, event start, direction,
 * names and earlier value.
 */
using System;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class EmitirApostaOddAux:EmitirApostaOdd
	{
		public DateTime CoAlt=DateTime.Now.AddDays(-10);
		public  DateTime InicioEvento;
		public  EventoOddRootWorkForce.ENDirecao Di;

		public string NmG="";
		public string NmM="";
		public string Nm="";
		public decimal CoAnt ;
	}
}
