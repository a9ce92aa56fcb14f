namespace Pelvera.SPInsight.Core.Migrations {

    internal sealed class Configuration : System.Data.Entity.Migrations.DbMigrationsConfiguration<Pelvera.SPInsight.Core.Models.DataModels.SharePointContext> {

        public Configuration() {
            // Lets Entity Framework alter the schema to match the model on its own, with no
            // explicit migration classes.
            AutomaticMigrationsEnabled = true;
        }


        /// <summary>
        /// Left empty, so no starting data is written after an upgrade.
        /// </summary>
        protected override void Seed(Pelvera.SPInsight.Core.Models.DataModels.SharePointContext context) {
            //  This method will be called after migrating to the latest version.
        }

    }
}
