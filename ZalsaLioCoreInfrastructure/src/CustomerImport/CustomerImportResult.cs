/*
 * Counts the outcome of one customer import and prints the four counts on a single line.
 */
namespace ZalsaLio.Core.Infrastructure.CustomerImport
{
    public class CustomerImportResult
    {
        public int Inserted { get; set; }

        public int Updated { get; set; }

        public int Unchanged { get; set; }

        public int Deactivated { get; set; }

        /// <summary>
        /// Unchanged rows are not counted: Inserted 0, Updated 0, Unchanged 12 and Deactivated 0
        /// give false.
        /// </summary>
        public bool HasChanges => Inserted > 0 || Updated > 0 || Deactivated > 0;

        public override string ToString()
        {
            return $"Inserted: {Inserted}, Updated: {Updated}, Unchanged: {Unchanged}, Deactivated: {Deactivated}";
        }
    }
}
