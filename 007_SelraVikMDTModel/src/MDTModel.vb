Imports System.Data.Metadata.Edm
Imports System.Data.Objects.DataClasses

<Assembly: EdmSchema()>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_AccessRoles_Groups", "Groups", RelationshipMultiplicity.ZeroOrOne, GetType(Group), "AccessRoles", RelationshipMultiplicity.Many, GetType(AccessRole), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_Users_AccessRoles_AccessRoles", "AccessRoles", RelationshipMultiplicity.ZeroOrOne, GetType(AccessRole), "Users_AccessRoles", RelationshipMultiplicity.Many, GetType(AccessRoleMember), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_Users_AccessRoles_Users", "Users", RelationshipMultiplicity.ZeroOrOne, GetType(User), "Users_AccessRoles", RelationshipMultiplicity.Many, GetType(AccessRoleMember), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_Categories_Groups_Categories", "Categories", RelationshipMultiplicity.One, GetType(Category), "Categories_Groups", RelationshipMultiplicity.Many, GetType(Categories_Groups), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_Categories_Groups_Groups", "Groups", RelationshipMultiplicity.One, GetType(Group), "Categories_Groups", RelationshipMultiplicity.Many, GetType(Categories_Groups), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_Settings_Categories_Categories", "Categories", RelationshipMultiplicity.One, GetType(Category), "Settings_Categories", RelationshipMultiplicity.Many, GetType(Settings_Category), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_Settings_Categories_Lists", "Lists", RelationshipMultiplicity.ZeroOrOne, GetType(List), "Settings_Categories", RelationshipMultiplicity.Many, GetType(Settings_Category), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_ListEntries_Lists", "Lists", RelationshipMultiplicity.ZeroOrOne, GetType(List), "ListEntries", RelationshipMultiplicity.Many, GetType(ListEntry), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "FK_LocationIdentity", "LocationIdentity", RelationshipMultiplicity.One, GetType(LocationIdentity), "LocationIdentity_DefaultGateway", RelationshipMultiplicity.Many, GetType(LocationIdentity_DefaultGateway), True)>
<Assembly: EdmRelationship("MDT2008TestModel", "LocationIdentityLocationIdentity_ADSite", "LocationIdentity", RelationshipMultiplicity.One, GetType(LocationIdentity), "LocationIdentity_ADSite", RelationshipMultiplicity.Many, GetType(LocationIdentity_ADSite), True)>
