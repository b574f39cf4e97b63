/*
 * Resource types that select a sync factory; only EmailSender is defined.
 */
namespace ZalsaLio.ExternalSync.EmailSender;
    
public enum ResourceType
{
    EmailSender = 246,
}
