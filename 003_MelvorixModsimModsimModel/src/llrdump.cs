/*
 * Linked list node pairing a number with a description.
 */
namespace Melvorix.Modsim.ModsimModel
{
    internal class llrdump
    {
        public int number;
        public string description;
        public llrdump next;

        /// <summary>
        /// Static, so one head is shared across all nodes; starts null.
        /// </summary>
        public static llrdump RDHead = null;
    }
}
