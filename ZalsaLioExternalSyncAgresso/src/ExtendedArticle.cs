/*
 * Adds str_unit to article. The constructor copies each public property of the given object onto
 * the new instance by name, through reflection.
 */
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Agresso
{
    public class ExtendedArticle : article
    {
        public string str_unit { get; set; }

        public ExtendedArticle(article baseClass)
        {
            foreach (var property in baseClass.GetType().GetProperties())
            {
                this.GetType().GetProperty(property.Name).SetValue(this, property.GetValue(baseClass));
            }
        }
    }
}
