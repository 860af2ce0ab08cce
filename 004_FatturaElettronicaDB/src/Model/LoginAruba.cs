/*
 * Maps a stored login token to the LoginAruba table: the access and refresh tokens, token type,
 * lifetime, client, user, and issue and expiry times. It holds data only and builds no SQL.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.Linq.Mapping;

namespace FatturaElettronicaDB.Model
{
    [Table(Name = "LoginAruba")]
    public class LoginAruba
    {
        [Column(DbType = "INTEGER", Name = "Id", IsPrimaryKey = true, IsDbGenerated = true)]
        [Key]
        public int Id { get; set; }

        [Column(DbType = "TEXT", Name = "AccessToken")]
        public string AccessToken { get; set; }

        [Column(DbType = "TEXT", Name = "TokenType")]
        public string TokenType{ get; set; }

        /// <summary>
        /// The lifetime is kept as a plain integer alongside the absolute Issued and Expires times.
        /// </summary>
        [Column(DbType = "INTEGER", Name = "ExpiresIn")]
        public int ExpiresIn { get; set; }

        [Column(DbType = "TEXT", Name = "RefreshToken")]
        public string RefreshToken { get; set; }

        [Column(DbType = "TEXT", Name = "ClientId")]
        public string ClientId { get; set; }

        [Column(DbType = "TEXT", Name = "UserName")]
        public string UserName { get; set; }

        /// <summary>
        /// These DateTime properties are declared directly on TEXT columns, unlike the notification
        /// models, which store dates in string properties and convert them through TableBase
        /// helpers.
        /// </summary>
        [Column(DbType = "TEXT", Name = "Issued")]
        public DateTime Issued { get; set; }

        [Column(DbType = "TEXT", Name = "Expires")]
        public DateTime Expires { get; set; }
    }
}
