/*
 * Contract for a sender whose Start runs its send work; LogFileSender implements it.
 */
using Melroro.Zennoto.Entities;

namespace Melroro.Zennoto.Interfaces
{
    public interface ISender
    {
        void Start();
    }
}
