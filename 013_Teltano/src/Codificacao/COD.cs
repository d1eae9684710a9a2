/*
 * Encodes and decodes text with a 73-entry substitution table whose output depends on a running
 * sum of positions, so one character encodes differently depending on what precedes it. Codifica
 * upper-cases each character, adds its table position to a running total modulo the table size and
 * emits the symbol at that index. Decodifica looks each symbol's index back up and subtracts the
 * previous index to recover the position. Characters absent from the table are dropped in both
 * directions.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Teltano.Codificacao
{
	internal class COD
	{
		/// <summary>
		/// One table entry: a source character, the symbol it becomes, and its index in _codigos.
		/// </summary>
		private class Dados
		{
			public string original;

			public string destino;

			public int posicao;

			public Dados(string ori, string dest, int pos)
			{
				this.original = ori;
				this.destino = dest;
				this.posicao = pos;
			}
		}

		/// <summary>
		/// Each entry's posicao equals its list index, which both methods rely on when they index
		/// _codigos by a posicao value.
		/// </summary>
		private static List<COD.Dados> _codigos = new List<COD.Dados>()
		{
			new Dados("A", "!", 0),
			new Dados("B", "@", 1),
			new Dados("C", "#", 2),
			new Dados("D", "$", 3),
			new Dados("E", "%", 4),
			new Dados("F", "&", 5),
			new Dados("G", "*", 6),
			new Dados("H", "(", 7),
			new Dados("I", ")", 8),
			new Dados("J", "_", 9),
			new Dados("K", "+", 10),
			new Dados("L", "=", 11),
			new Dados("M", "§", 12),
			new Dados("N", "{", 13),
			new Dados("O", "}", 14),
			new Dados("P", "[", 15),
			new Dados("Q", "]", 16),
			new Dados("R", ";", 17),
			new Dados("S", ":", 18),
			new Dados("T", ">", 19),
			new Dados("U", "<", 20),
			new Dados("V", "£", 21),
			new Dados("X", "^", 22),
			new Dados("Y", "~", 23),
			new Dados("W", "¢", 24),
			new Dados("Z", "|", 25),
			new Dados("0", "a", 26),
			new Dados("1", "b", 27),
			new Dados("2", "c", 28),
			new Dados("3", "d", 29),
			new Dados("4", "e", 30),
			new Dados("5", "f", 31),
			new Dados("6", "g", 32),
			new Dados("7", "h", 33),
			new Dados("8", "i", 34),
			new Dados("9", "j", 35),
			new Dados("Ç", "k", 36),
			new Dados("-", "l", 37),
			new Dados(";", "m", 38),
			new Dados(" ", "n", 39),
			new Dados("Â", "o", 40),
			new Dados("À", "p", 41),
			new Dados("Á", "q", 42),
			new Dados("Ã", "r", 43),
			new Dados("Ê", "s", 44),
			new Dados("È", "t", 45),
			new Dados("É", "u", 46),
			new Dados("Î", "v", 47),
			new Dados("Ì", "x", 48),
			new Dados("Í", "y", 49),
			new Dados("Õ", "w", 50),
			new Dados("Ô", "z", 51),
			new Dados("Ò", "1", 52),
			new Dados("Ó", "2", 53),
			new Dados("Ü", "3", 54),
			new Dados("Û", "4", 55),
			new Dados("Ú", "5", 56),
			new Dados("Ù", "6", 57),
			new Dados("_", "7", 58),
			new Dados("|", "8", 59),
			new Dados("\\", "9", 60),
			new Dados("/", "0", 61),
			new Dados("&", "-", 62),
			new Dados(",", "?", 63),
			new Dados(".", "\\", 64),
			new Dados("+", "/", 65),
			new Dados("*", "Â", 66),
			new Dados("\"", "À", 67),
			new Dados("{", "Á", 68),
			new Dados("}", "Ã", 69),
			new Dados(":", "Ê", 70),
			new Dados("[", "¹", 71),
			new Dados("]", "²", 72)
		};

		internal static string Codifica(string STR)
		{
			int num = 0;
			int posicao = 0;
			string resultado = string.Empty;
			num = 0;
			while (num < STR.Length)
			{
				// Upper-casing lets lowercase input match the table's uppercase letters, so
				// decoding returns uppercase text.
				string upper = STR.Substring(num, 1).ToUpper();
				List<COD.Dados> list = 
					(from x in _codigos
					 where x.original == upper
					 select x).ToList<COD.Dados>();
				// An unmatched character adds nothing and leaves the running total unchanged.
				if (list.Count > 0)
				{
					COD.Dados item = list[0];
					// Running total modulo the table size: "AB" gives 0, then (0+1)%73=1, so "!@";
					// "BB" gives 1, then 2, so "@#".
					Math.DivRem(posicao + item.posicao, _codigos.Count, out posicao);
					item = _codigos[posicao];
					resultado = string.Concat(resultado, item.destino);
				}
				num++;
			}
			return resultado;
		}

		internal static string Decodifica(string STR)
		{
			int num = 0;
			int posicao = 0;
			string resultado = string.Empty;
			num = 0;
			while (num < STR.Length)
			{
				string str = STR.Substring(num, 1);
				List<COD.Dados> list = 
					(from x in _codigos
					 where x.destino == str
					 select x).ToList<COD.Dados>();
				if (list.Count > 0)
				{
					COD.Dados item = list[0];
					COD.Dados dado = _codigos[item.posicao];
					// The first decoded character had nothing added to it, so its index is its own
					// position.
					if (string.IsNullOrEmpty(resultado))
					{
						resultado = string.Concat(resultado, dado.original);
						posicao = dado.posicao;
					}
					else
					{
						// Undoes the running sum: for "@#" the indices 1 and 2 give 1, then 2-1=1,
						// so "BB". A negative difference wraps by adding 73, e.g. indices 72 then
						// 1 give 1-72+73=2.
						int diferenca = dado.posicao - posicao;
						if (diferenca < 0)
						{
							diferenca = _codigos.Count + diferenca;
						}
						item = _codigos[diferenca];
						resultado = string.Concat(resultado, item.original);
						// Keeps the raw encoded index rather than the decoded one, since the next
						// difference is taken against the encoded running total.
						posicao = dado.posicao;
					}
				}
				num++;
			}
			return resultado;
		}
	}
}
