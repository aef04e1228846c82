-- The [ext] schema: platform and plugin data as saved by ObjectSession ("platform" and "plugin"
-- values of each entity), in the columns the service queries read. Versions compare as text.
CREATE SCHEMA IF NOT EXISTS ext;

CREATE OR REPLACE VIEW ext."Platform" AS
SELECT v."EntityID",
    CAST(MAX(CASE WHEN v."Column" = 'exists' THEN v."Value" END) AS int) AS "Exists",
    CAST(MAX(CASE WHEN v."Column" = 'installable' THEN v."Value" END) AS int) AS "Installable",
    CAST(MAX(CASE WHEN v."Column" = 'upgradeable' THEN v."Value" END) AS int) AS "Upgradeable",
    MAX(CASE WHEN v."Column" = 'version' THEN v."Value" END) COLLATE "C" AS "Version",
    MAX(CASE WHEN v."Column" = 'min-upgrade-version' THEN v."Value" END) COLLATE "C" AS "MinUpgradeVersion",
    MAX(CASE WHEN v."Column" = 'changes' THEN v."Value" END) AS "Changes"
FROM dbo."Object_Value" AS v
WHERE v."Object" = 'platform' AND v."Index" = 0
GROUP BY v."EntityID";

CREATE OR REPLACE VIEW ext."Plugin" AS
SELECT v."EntityID",
    CAST(MAX(CASE WHEN v."Column" = 'exists' THEN v."Value" END) AS int) AS "Exists",
    CAST(MAX(CASE WHEN v."Column" = 'type' THEN v."Value" END) AS int) AS "PluginType",
    MAX(CASE WHEN v."Column" = 'version' THEN v."Value" END) COLLATE "C" AS "Version",
    MAX(CASE WHEN v."Column" = 'min-platform-version' THEN v."Value" END) COLLATE "C" AS "MinPlatformVersion",
    MAX(CASE WHEN v."Column" = 'max-platform-version' THEN v."Value" END) COLLATE "C" AS "MaxPlatformVersion"
FROM dbo."Object_Value" AS v
WHERE v."Object" = 'plugin' AND v."Index" = 0
GROUP BY v."EntityID";
