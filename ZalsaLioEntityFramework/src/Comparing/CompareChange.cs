/*
 * Pairs a database object with a same-identity model whose mapped values differ.
 */
namespace ZalsaLio.EntityFramework.Comparing
{
    public class CompareChange<T, M>
    {
        public T DbObject { get; set; }
        public M Model { get; set; }
    }
}
