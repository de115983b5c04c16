/*
 * Stand-in for the plug-in's native AutoCAD modules MiteroGradingAcad.arx and MiteroCLibAcad.arx (ObjectARX code that
 * runs inside AutoCAD, next to the drawing). They cannot be had and AutoCAD is not rebuilt: every call returns at once
 * and does nothing. The grading gives no new object (a null id); the feature-line calls answer eErrorOccured (nothing
 * selected or found where they select), so the plug-in reports that it could not do the work.
 * A run may give the module a feature line (standin_featureline: X, Y, Z and station of each vertex), as Editor.Answers
 * gives the prompts their answers: the conversion then answers eOk and the elevation points are that line's vertices.
 * The last grading call's mode and mid-ordinate distance are kept (standin_last_grading) and said on stderr.
 * Built by stubs/AutoCAD/AutoCAD.csproj with gcc (as both file names) where gcc is there.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum { eOk = 0, eFailedToSelect = 14, eErrorOccured = 16 };

static void say(const char *what)
{
    fprintf(stderr, "[%s: stand-in of AutoCAD's native module, nothing done]\n", what);
}

static double *fl_points;
static int fl_length, last_mode;
static double last_midordinatedist;

void standin_featureline(const double *points, int length)
{
    free(fl_points);
    fl_points = length > 0 ? malloc(length * sizeof(double)) : 0;
    fl_length = length > 0 ? length : 0;
    if (fl_length) memcpy(fl_points, points, length * sizeof(double));
}

void standin_last_grading(int *mode, double *midordinatedist) { *mode = last_mode; *midordinatedist = last_midordinatedist; }

/* MiteroGradingAcad.arx */
intptr_t mitero_autocadgrading(intptr_t id, int mode, double offset, double dz, double startstat, double endstat, double midordinatedist)
{
    last_mode = mode;
    last_midordinatedist = midordinatedist;
    fprintf(stderr, "[mitero_autocadgrading (mode %d, mid-ordinate distance %g): stand-in of AutoCAD's native module, nothing done]\n", mode, midordinatedist);
    return 0;
}

/* MiteroCLibAcad.arx: feature lines (3D polylines with elevation points) and their overrule */
int mitero_featureline_add_overrule(void) { say("mitero_featureline_add_overrule"); return eErrorOccured; }
int mitero_featureline_remove_overrule(void) { return eErrorOccured; }
int mitero_featureline_get_featurelineid(intptr_t *objectId) { return eErrorOccured; }
void mitero_featureline_get_elevpts(intptr_t objectId, double **points, int *arrayLength, int **pointType, int *typeLength)
{
    *points = 0; *arrayLength = fl_length; *pointType = 0; *typeLength = fl_length / 4;
    if (!fl_length) return;
    *points = memcpy(malloc(fl_length * sizeof(double)), fl_points, fl_length * sizeof(double));
    *pointType = calloc(fl_length / 4, sizeof(int)); /* every point a vertex */
}
int mitero_featureline_set_elevpt(intptr_t objectId, int *elevPtIndexes, double *elevations, int length) { return eErrorOccured; }
int mitero_featureline_insert_elevpt(intptr_t objectId, double station, double elevation) { return eErrorOccured; }
int mitero_featureline_select_elevpt(intptr_t objectId, int *elevPtIndex) { *elevPtIndex = -1; return eFailedToSelect; }
int mitero_featureline_erase_elevpt(intptr_t objectId, int *elevPointIndex, int length) { return eErrorOccured; }
int mitero_featureline_convert_to(intptr_t objectId, double midOrdinateDist)
{
    if (fl_length) return eOk;
    say("mitero_featureline_convert_to");
    return eErrorOccured;
}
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
