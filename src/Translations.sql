CREATE TABLE [Translations] (
    [Key] NVARCHAR(255) NOT NULL,
    [Text] NVARCHAR(4000) NULL,
    [LanguageID] INT NOT NULL,
    [UserDefined] BIT NOT NULL DEFAULT 0,
    PRIMARY KEY ([Key], [LanguageID])
)
