/*
 * Attaches an EmitirBolaoEvento to each event; the events adapter keeps the entered scores in it.
 */
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class BolaoEventoWorkForceAux : BolaoEventoWorkForce
    {
        public EmitirBolaoEvento Aposta;
    }
}
