// Stand-in for the SDK's file-based user management: users with salted PBKDF2 password hashes,
// kept in a JSON file (the SDK's own file format is not known here).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text.Json;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>A user known to the server.</summary>
    public interface IUser
    {
        string Username { get; }
        uint UserConfigurationMask { get; }
        string Description { get; }
        bool VerifyUser(string password);
    }

    /// <summary>The store of users the server validates user name tokens against.</summary>
    public interface IUserManager
    {
        IEnumerable<IUser> Users { get; }
        event EventHandler UsersChanged;
        IUser FindUser(string userName);
        void AddUser(string userName, string password, UserConfigurationMask userConfiguration, string description);
        void ChangePassword(string userName, string oldPassword, string newPassword);
        void ModifyUser(string userName, bool modifyPassword, string password, bool modifyUserConfiguration, UserConfigurationMask userConfiguration, bool modifyDescription, string description);
        void DeleteUser(string userName);
    }

    /// <summary>One stored user: name, salt, hash, configuration mask and description.</summary>
    public class UserProfile : IUser
    {
        public string Username { get; set; }
        public string Salt { get; set; }
        public string PasswordHash { get; set; }
        public uint UserConfigurationMask { get; set; }
        public string Description { get; set; }

        public void SetPassword(string password)
        {
            byte[] salt = RandomNumberGenerator.GetBytes(16);
            Salt = Convert.ToBase64String(salt);
            PasswordHash = Convert.ToBase64String(Hash(password, salt));
        }

        public bool VerifyUser(string password)
        {
            if (password == null || Salt == null || PasswordHash == null) return false;
            return CryptographicOperations.FixedTimeEquals(Hash(password, Convert.FromBase64String(Salt)), Convert.FromBase64String(PasswordHash));
        }

        private static byte[] Hash(string password, byte[] salt) =>
            Rfc2898DeriveBytes.Pbkdf2(password ?? string.Empty, salt, 100000, HashAlgorithmName.SHA256, 32);
    }

    /// <summary>Loads and saves user profiles.</summary>
    public static class UserManagementHandler
    {
        /// <summary>Returns the profiles in the file, or null when the file does not exist.</summary>
        public static List<UserProfile> Load(FileInfo file)
        {
            if (file == null || !file.Exists) return null;
            return JsonSerializer.Deserialize<List<UserProfile>>(File.ReadAllText(file.FullName)) ?? new List<UserProfile>();
        }

        public static void Save(FileInfo file, IEnumerable<UserProfile> users)
        {
            if (file == null) return;
            file.Directory?.Create();
            File.WriteAllText(file.FullName, JsonSerializer.Serialize(users.ToList(), new JsonSerializerOptions { WriteIndented = true }));
        }
    }

    /// <summary>User manager that keeps its users in the file named by the server's user management settings.</summary>
    public class FileBasedUserManager : IUserManager
    {
        private readonly object m_lock = new object();
        private readonly List<UserProfile> m_users;
        private readonly ServerManager m_server;

        public FileBasedUserManager(ServerManager server) : this(server, null) { }
        public FileBasedUserManager(ServerManager server, List<UserProfile> users)
        {
            m_server = server;
            m_users = users ?? new List<UserProfile>();
        }

        public event EventHandler UsersChanged;

        public IEnumerable<IUser> Users { get { lock (m_lock) { return m_users.ToArray(); } } }

        public IUser FindUser(string userName)
        {
            lock (m_lock) { return m_users.FirstOrDefault(u => u.Username == userName); }
        }

        public void AddUser(string userName, string password, UserConfigurationMask userConfiguration, string description)
        {
            if (string.IsNullOrEmpty(userName)) throw new StatusException(StatusCodes.BadInvalidArgument);
            lock (m_lock)
            {
                if (m_users.Any(u => u.Username == userName)) throw new StatusException(StatusCodes.BadAlreadyExists);
                var user = new UserProfile { Username = userName, UserConfigurationMask = (uint)userConfiguration, Description = description };
                user.SetPassword(password);
                m_users.Add(user);
            }
            Changed();
        }

        public void ChangePassword(string userName, string oldPassword, string newPassword)
        {
            lock (m_lock)
            {
                var user = m_users.FirstOrDefault(u => u.Username == userName) ?? throw new StatusException(StatusCodes.BadNotFound);
                if (!user.VerifyUser(oldPassword)) throw new StatusException(StatusCodes.BadUserAccessDenied);
                user.SetPassword(newPassword);
                user.UserConfigurationMask &= ~(uint)UserConfigurationMask.MustChangePassword;
            }
            Changed();
        }

        public void ModifyUser(string userName, bool modifyPassword, string password, bool modifyUserConfiguration, UserConfigurationMask userConfiguration, bool modifyDescription, string description)
        {
            lock (m_lock)
            {
                var user = m_users.FirstOrDefault(u => u.Username == userName) ?? throw new StatusException(StatusCodes.BadNotFound);
                if (modifyPassword) user.SetPassword(password);
                if (modifyUserConfiguration) user.UserConfigurationMask = (uint)userConfiguration;
                if (modifyDescription) user.Description = description;
            }
            Changed();
        }

        public void DeleteUser(string userName)
        {
            lock (m_lock)
            {
                var user = m_users.FirstOrDefault(u => u.Username == userName) ?? throw new StatusException(StatusCodes.BadNotFound);
                if ((user.UserConfigurationMask & (uint)UserConfigurationMask.NoDelete) != 0) throw new StatusException(StatusCodes.BadUserAccessDenied);
                m_users.Remove(user);
            }
            Changed();
        }

        private void Changed()
        {
            string path = m_server?.Settings?.UserIdentitySettings?.UserManagement?.FilePath;
            if (!string.IsNullOrEmpty(path))
            {
                lock (m_lock) { UserManagementHandler.Save(new FileInfo(path), m_users); }
            }
            UsersChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
