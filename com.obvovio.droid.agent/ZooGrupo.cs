/*
 * Maps two-digit endings to 25 numbered groups of four numbers each, and maps numbers back to
 * their group. A ZooGrupo holds a group number and the name looked up for it. Numeros lists the
 * group's endings, LoadGrupos builds all groups, and GetGrupo finds the group whose list contains
 * the last two digits of a number.
 */
using System.Collections.Generic;
using System.Linq;
using static BelroVan.Pcl.Dto.ModalidadeZoo;

namespace com.obvovio.droid.agent
{
    public class ZooGrupo
    {
        public string Grupo; // 1 A 25

        public string NomeBicho = "";


        /// <summary>
        /// An empty group stands for a "none" entry and skips the name lookup, leaving NomeBicho
        /// empty.
        /// </summary>
        public ZooGrupo(string g)
        {
            Grupo = g;

            if (g == "") return;

            NomeBicho = GetNomeGrupoFromGrupo(Grupo);
        }

        public string NomeGrupo()
        {
            if (Grupo == "") return "";
            else
            {
           
                    return "Grupo " + Grupo;

            }

         
        }

        public List<string> Numeros()
        {
            var ret = new List<string>();
            if (Grupo == "25")
            {
                ret.Add("97");
                ret.Add("98");
                ret.Add("99");
                ret.Add("00");
            }
            else
                if (Grupo == "")
            {
                ret.Add("");
                ret.Add("");
                ret.Add("");
                ret.Add("");
            }
            else
            {
                // Each group covers four consecutive endings: group 09 gives pri = 32 and endings
                // 33 to 36. Group 25 is handled above because its last ending wraps to 00.
                var pri = (Grupo.ToInt() - 1) * 4;
                ret.Add((pri + 1).ToString("00"));
                ret.Add((pri + 2).ToString("00"));
                ret.Add((pri + 3).ToString("00"));
                ret.Add((pri + 4).ToString("00"));
            }

            return ret;
        }


        public static List<ZooGrupo> LoadGrupos(bool nenhum)
        {
            var ret = new List<ZooGrupo>();
            // When nenhum is true, the empty entry is placed first, ahead of groups 01 to 25.
            if (nenhum)
                ret.Add(new ZooGrupo(""));


            for (var i = 1; i < 26; i++)
            {
                ret.Add(new ZooGrupo(i.ToString("00")));
            }
            return ret;
        }

        public static string GetGrupo(string milhar)
        {
            if (milhar == "") return "";

            var buscando = "";
            if (milhar.Length == 1)
                buscando = milhar;
            else
                buscando = milhar.Substring(milhar.Length - 2, 2);


            var grupos = ZooGrupo.LoadGrupos(false);
            // Example: milhar "1234" gives "34", which is found in group 09 (33 to 36), so "09" is
            // returned.
            var gr = grupos.FirstOrDefault(x => x.Numeros().Contains(buscando));
            if (gr == null) return "";
            else return gr.Grupo;
        }

        public static string GetGrupoNome(string milhar)
        {
            var ret = GetGrupo(milhar);
            var grupoObj = new ZooGrupo(ret);
            // When no group is found the result is a single space, since the empty group has an
            // empty name.
            ret = ret +" "+ grupoObj.NomeBicho;
            return ret;
        }
    }
}
