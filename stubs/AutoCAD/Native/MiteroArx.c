/*
 * Stand-in for the plug-in's native AutoCAD modules MiteroGradingAcad.arx and MiteroCLibAcad.arx (ObjectARX code that
 * runs inside AutoCAD, next to the drawing). They cannot be had and AutoCAD is not rebuilt: every call returns at once
 * and does nothing. The grading gives no new object (a null id); the feature-line calls answer eErrorOccured (nothing
 * selected or found where they select), so the plug-in reports that it could not do the work.
 * Built by stubs/AutoCAD/AutoCAD.csproj with gcc (as both file names) where gcc is there.
 */
#include <stdint.h>
#include <stdio.h>

enum { eOk = 0, eFailedToSelect = 14, eErrorOccured = 16 };

static void say(const char *what)
{
    fprintf(stderr, "[%s: stand-in of AutoCAD's native module, nothing done]\n", what);
}

/* MiteroGradingAcad.arx */
intptr_t mitero_autocadgrading(intptr_t id, int mode, double offset, double dz, double startstat, double endstat, double midordinatedist)
{
    say("mitero_autocadgrading");
    return 0;
}

/* MiteroCLibAcad.arx: feature lines (3D polylines with elevation points) and their overrule */
int mitero_featureline_add_overrule(void) { say("mitero_featureline_add_overrule"); return eErrorOccured; }
int mitero_featureline_remove_overrule(void) { return eErrorOccured; }
int mitero_featureline_get_featurelineid(intptr_t *objectId) { return eErrorOccured; }
void mitero_featureline_get_elevpts(intptr_t objectId, double **points, int *arrayLength, int **pointType, int *typeLength)
{
    *points = 0; *arrayLength = 0; *pointType = 0; *typeLength = 0;
}
int mitero_featureline_set_elevpt(intptr_t objectId, int *elevPtIndexes, double *elevations, int length) { return eErrorOccured; }
int mitero_featureline_insert_elevpt(intptr_t objectId, double station, double elevation) { return eErrorOccured; }
int mitero_featureline_select_elevpt(intptr_t objectId, int *elevPtIndex) { *elevPtIndex = -1; return eFailedToSelect; }
int mitero_featureline_erase_elevpt(intptr_t objectId, int *elevPointIndex, int length) { return eErrorOccured; }
int mitero_featureline_convert_to(intptr_t objectId, double midOrdinateDist) { say("mitero_featureline_convert_to"); return eErrorOccured; }
int mitero_featureline_set_default_mid_ordinate_dist(double midOrdDistance) { return eErrorOccured; }
int mitero_featureline_get_default_mid_ordinate_dist(double midOrdDistance) { return eErrorOccured; }
int mitero_featureline_set_mid_ordinate_dist(intptr_t objectId, int regenerate, double midOrdDistance) { return eErrorOccured; }
int mitero_featureline_get_mid_ordinate_dist(intptr_t objectId, double *midOrdDistance) { return eErrorOccured; }
int mitero_featureline_interpolate(intptr_t objectId, double start_elevation, double end_elevation, int *indexes, int lenght) { return eErrorOccured; }
int mitero_featureline_get_station_jig(intptr_t objectId, double *station, double *x, double *y, double *z)
{
    *station = 0; *x = 0; *y = 0; *z = 0;
    return eFailedToSelect;
}
