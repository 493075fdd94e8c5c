/*
 * Entity Framework 6 context over the Oracle database, exposing five tables as DbSets. Besides the
 * sets it offers a count of ARKNFD records not yet processed. It also looks up column maximum
 * lengths in the model metadata, which FPIIVA and FPRITE use through ToValidString to cut XML text
 * before it is stored.
 */
using PRIRORIO.BradarenModels.Extensions;
using PRIRORIO.Enums;
using System;
using System.Data.Entity;
using System.Data.Entity.Core.Metadata.Edm;
using System.Data.Entity.Core.Objects;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;

namespace PRIRORIO.BradarenModels
{
    using System;
    using System.Data.Entity;
    using System.Data.Entity.Infrastructure;
    using System.Diagnostics.CodeAnalysis;

    /// <summary>
    /// Database-first context: the model comes from the OracleBradaren EDMX metadata, and
    /// OnModelCreating throws so Code First is never used.
    /// </summary>
    public class OracleBradarenEntities : DbContext
    {
        public OracleBradarenEntities()
            : base("name=OracleBradarenEntities")
        {
        }

        /// <summary>
        /// The plain provider string is wrapped in an entity connection string that names the
        /// embedded csdl, ssdl and msl resources and the Oracle managed provider.
        /// </summary>
        public OracleBradarenEntities(string ConnectionString)
            : base(OracleConnectionString(ConnectionString))
        {
        }

        private static string OracleConnectionString(string ConnectionString)
        {
            return $"metadata=res://*/OracleBradaren.csdl|res://*/OracleBradaren.ssdl|res://*/OracleBradaren.msl;provider=Oracle.ManagedDataAccess.Client;provider connection string=\"{ConnectionString}\"";
        }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            throw new UnintentionalCodeFirstException();
        }

        public virtual DbSet<ARKNFD> ARKNFD { get; set; }
        public virtual DbSet<FPHEAD> FPHEAD { get; set; }
        public virtual DbSet<FPIIVA> FPIIVA { get; set; }
        public virtual DbSet<FPSCAD> FPSCAD { get; set; }
        public virtual DbSet<FPRITE> FPRITE { get; set; }

        /// <summary>
        /// Counts ARKNFD records whose STATOELABORAZIONENFD differs from the Elaborato state value.
        /// </summary>
        public int Test()
        {
            return ARKNFD.Count(m => m.STATOELABORAZIONENFD != (int)enmStatoElaborazioneDocumento.Elaborato);
        }

        /// <summary>
        /// Only the member name of the lambda is used, never its value: GetMaxLength("FPIIVA", ()
        /// =&gt; entity.NATURAIIVA) finds the FPIIVA conceptual entity, takes its NATURAIIVA
        /// property and returns that property's MaxLength facet. The result is null when there is
        /// no limit or no match, and a lambda body that is not a property access throws
        /// InvalidCastException.
        /// </summary>
        public int? GetMaxLength<T>(string tableName, Expression<Func<T>> property)
        {
            ObjectContext octx = ((IObjectContextAdapter)this).ObjectContext;
            PropertyInfo propertyInfo = (PropertyInfo)((MemberExpression)property.Body).Member;
            return octx.MetadataWorkspace.GetItems(DataSpace.CSpace)
                .OfType<EntityType>()
                .Where(et => et.Name == tableName)
                .SelectMany(et => et.Properties.Where(p => p.Name == propertyInfo.Name))
                .Select(p => p.MaxLength)
                .FirstOrDefault();
        }
    }
}
