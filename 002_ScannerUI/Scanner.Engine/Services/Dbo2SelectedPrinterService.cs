/*
 * Reads and saves the printer name for the DBO No.2 blanks in the data store's Dbo2 section, kept
 * with the rest of the station state.
 */
using System.Threading.Tasks;
using Scanner.Engine.Core.Serializer;

namespace Scanner.Engine.Services
{
    /// <summary>
    /// The printer chosen for the DBO No.2 blanks.
    /// </summary>
    public class Dbo2SelectedPrinterService
    {
        private readonly DataStore _store;

        public Dbo2SelectedPrinterService(DataStore store)
        {
            _store = store;
        }

        public Task<string> GetPrinter() => Task.FromResult(_store.Read(s => s.Dbo2.Printer));

        public Task SetPrinter(string printer) => Task.FromResult(_store.Change(s => s.Dbo2.Printer = printer));
    }
}
