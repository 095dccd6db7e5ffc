/*
 * Pairs a forecast name with its time series, created empty, plus links to neighbouring Forcast
 * objects.
 */
namespace Melvorix.Modsim.ModsimModel
{
    public class Forcast
    {
        public Forcast()
        {
            forcastdata = new TimeSeries();
        }
        public TimeSeries forcastdata;
        public string forcastname;
        public Forcast prev;
        public Forcast next;
    }
}
