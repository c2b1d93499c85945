/* Stand-in for the CAD host's native acedGrDraw: nothing is drawn; each temporary vector is
   handed to the managed stand-in (Application.vb), which keeps it on the active Editor. */
typedef void (*grdraw_sink)(const double *from, const double *to, int color, int highlight);

static grdraw_sink sink;

void acedSetGrDrawSink(grdraw_sink s)
{
    sink = s;
}

int acedGrDraw(const double *from, const double *to, int color, int highlight)
{
    if (!sink)
        return 0;
    sink(from, to, color, highlight);
    return 1;
}
