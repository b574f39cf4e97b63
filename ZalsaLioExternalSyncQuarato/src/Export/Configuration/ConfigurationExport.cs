/*
 * Pushes each cabinet's configuration from ValbeTra to Quarato. Run blocks on ExportCabinets,
 * which lists the cabinets and handles them one at a time: it reads the cabinet's keys, then its
 * admins and users, and maps them into Quarato's Cabinet model with key tags turned into key
 * positions. The JSON bytes are then posted to Quarato's cabinet files under that cabinet id.
 * Every step writes into one LogBuilder that Run creates. Run logs it as information on success,
 * or as an error with the exception, which it then rethrows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

using Quarato.ApiClient;
using Quarato.ApiClient.Interfaces;
using Quarato.ApiClient.Models;

using Newtonsoft.Json;

using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Logging;
using ZalsaLio.ExternalSync.Quarato.ValbeTra;

using Serilog;

namespace ZalsaLio.ExternalSync.Quarato.Export.Configuration
{
    public class ConfigurationExport : BaseExternalSync
    {
        private readonly IValbeTraClient _valbeTraClient;
        private readonly IQuaratoApiClientV2 _quaratoApiClient;
        private readonly ILogger _logger;
        /// <summary>
        /// Created anew by each Run; the private helpers write sections and messages into it, so
        /// they work only after Run has set it.
        /// </summary>
        private LogBuilder _logBuilder;

        public ConfigurationExport(IValbeTraClient valbeTraClient, IQuaratoApiClientV2 quaratoApiClient, ILogger logger)
        {
            _valbeTraClient = valbeTraClient;
            _quaratoApiClient = quaratoApiClient;
            _logger = logger;
        }

        public override IExternalSyncResult Run()
        {
            _logBuilder = new LogBuilder(nameof(Run));
            try
            {
                // True when at least one cabinet was listed and exported; false when ValbeTra
                // returned no cabinets, in which case nothing is posted.
                var modified = ExportCabinets().GetAwaiter().GetResult();
                _logger.Information(_logBuilder.Finalize());
                return Completed(modified);
            }
            catch (Exception e)
            {
                _logger.Error(_logBuilder.FinalizeWithException(e));
                // A failure in any cabinet ends the whole run here, so cabinets after the failing
                // one are not exported in this run.
                throw;
            }
        }

        private async Task<bool> ExportCabinets()
        {
            var cabinets = await GetMelroroCabinets().ConfigureAwait(false);
            if (cabinets.Count <= 0)
            {
                return false;
            }

            foreach (var cabinet in cabinets)
            {
                await ExportCabinet(cabinet);
            }

            return true;
        }

        private async Task ExportCabinet(CabinetModelResult melroroCabinet)
        {
            using (_logBuilder.Section("ExportCabinet id=" + melroroCabinet.Idcab))
            {
                // Keys are read before users because each user's key tags are resolved to
                // positions against this list.
                var keys = await GetMelroroKeys(melroroCabinet.Idcab);
                var cabinet = new Cabinet
                {
                    Idcab = melroroCabinet.Idcab,
                    Name = melroroCabinet.Name,
                    AlcoholLockFrequency = melroroCabinet.AlcoholLockFrequency,
                    Keys = keys,
                    Users = await GetMelroroAllUsers(melroroCabinet.Idcab, keys)
                };


                // The whole cabinet, keys and users included, goes to Quarato as one UTF-8 JSON
                // payload; its byte count is put in the log section name.
                var serializedPayload = JsonConvert.SerializeObject(cabinet);
                var payload = Encoding.UTF8.GetBytes(serializedPayload);

                using (_logBuilder.Section($"Uploading file, size: {payload.Length}"))
                {
                    await _quaratoApiClient.CabinetFiles.Post(melroroCabinet.Idcab, payload).ThrowIfError();
                }
            }
        }

        private async Task<List<CabinetModelResult>> GetMelroroCabinets()
        {
            using (_logBuilder.Section(nameof(GetMelroroCabinets)))
            {
                var cabinets = (await _valbeTraClient.CabinetsAsync()).ToList();
                _logBuilder.AddMessage($"Cabinets count: {cabinets.Count}");
                return cabinets;
            }
        }

        private async Task<List<Key>> GetMelroroKeys(string idcab)
        {
            using (_logBuilder.Section(nameof(GetMelroroKeys)))
            {
                var keys = (await _valbeTraClient.Keys(idcab).ConfigureAwait(false))
                    .Select(k => new Key
                    {
                        Position = k.Position,
                        Name = k.Name,
                        KeyNumber = k.KeyNumber,
                        Tag = k.Tag
                    })
                    .ToList();
                _logBuilder.AddMessage($"Keys count:  {keys.Count}");
                return keys;
            }
        }

        /// <summary>
        /// Maps a ValbeTra user to Quarato's User, turning tags into positions. Each tag takes the
        /// position of the first key with an equal Tag. Tags with no matching key are skipped, and
        /// each position is added once, in order of first use. Example: keys at 3 with tag t1 and
        /// at 5 with tag t2, and tags t2, x, t1, t2, give positions 5, 3. A null KeyTagAccesses
        /// throws in the foreach.
        /// </summary>
        internal static User MelroroUserToModel(CabinetUserModelResult user, UserType type, List<Key> melroroKeys)
        {
            var accessibleKeyPositions = new List<int>();
            foreach (var tag in user.KeyTagAccesses)
            {
                var position = melroroKeys.FirstOrDefault(x => x.Tag == tag)?.Position;
                if (position.HasValue && !accessibleKeyPositions.Contains(position.Value))
                {
                    accessibleKeyPositions.Add(position.Value);
                }
            }
            return new User
            {
                UserNo = user.UserNo,
                Name = user.Name,
                Tag = user.Tag,
                UserType = type,
                AlcoholLockFrequency = user.AlcoholLockFrequency,
                AccessibleKeysPositions = accessibleKeyPositions
            };
        }

        /// <summary>
        /// Admins come first and keep UserType.Admin; a normal user is added only when no entry
        /// with its UserNo is in the list yet. The list grows as users are added, so a repeated
        /// UserNo among normal users also keeps only the first. Example: admins 1, 2 and users 2,
        /// 3, 3 give 1, 2 (admin), 3.
        /// </summary>
        private async Task<List<User>> GetMelroroAllUsers(string idcab, List<Key> melroroKeys)
        {
            var melroroAdmins = await GetMelroroAdmins(idcab, melroroKeys).ConfigureAwait(false);

            var melroroUsers = await GetMelroroUsers(idcab, melroroKeys).ConfigureAwait(false);
            foreach (var user in melroroUsers)
            {
                if (!melroroAdmins.Any(a => a.UserNo == user.UserNo))
                {
                    melroroAdmins.Add(user);
                }
            }

            // No section is opened here, so this count lands in the enclosing ExportCabinet
            // section.
            _logBuilder.AddMessage($"Total Melroro user count:  {melroroAdmins.Count}");
            return melroroAdmins;
        }

        private async Task<List<User>> GetMelroroAdmins(string idcab, List<Key> melroroKeys)
        {
            using (_logBuilder.Section(nameof(GetMelroroAdmins)))
            {
                var users = (await _valbeTraClient.Admins(idcab).ConfigureAwait(false))
                    .Select(u => MelroroUserToModel(u, UserType.Admin, melroroKeys))
                    .ToList();
                _logBuilder.AddMessage($"Admins count:  {users.Count}");
                return users;
            }
        }
        private async Task<List<User>> GetMelroroUsers(string idcab, List<Key> melroroKeys)
        {
            using (_logBuilder.Section(nameof(GetMelroroUsers)))
            {
                var users = (await _valbeTraClient.Users(idcab).ConfigureAwait(false))
                    .Select(u => MelroroUserToModel(u, UserType.Normal, melroroKeys))
                    .ToList();
                _logBuilder.AddMessage($"Users count:  {users.Count}");
                return users;
            }
        }
    }
}
