using System;

namespace ZalsaLio.Core.Types;

/// <summary>
/// The setting that points a host fixed in code elsewhere (a run on one machine points it at a stand-in).
/// MELRORO_HOSTS (environment) maps hosts to base URLs: "api.46elks.com=http://127.0.0.1:5120,login.microsoftonline.com=http://127.0.0.1:5121".
/// Url gives the code's literal with its scheme, host and port replaced by the mapped base, path and query kept;
/// a host that isn't mapped keeps the literal.
/// </summary>
public static class OutsideHost
{
    public static string Url(string literal)
    {
        if (!Uri.TryCreate(literal, UriKind.Absolute, out var uri)) return literal;
        foreach (var pair in (Environment.GetEnvironmentVariable("MELRORO_HOSTS") ?? "").Split(','))
        {
            var kv = pair.Split(new[] { '=' }, 2);
            if (kv.Length == 2 && string.Equals(kv[0].Trim(), uri.Host, StringComparison.OrdinalIgnoreCase))
                return kv[1].Trim().TrimEnd('/') + literal.Substring(literal.IndexOf('/', uri.Scheme.Length + 3) is var i && i >= 0 ? i : literal.Length);
        }
        return literal;
    }
}
