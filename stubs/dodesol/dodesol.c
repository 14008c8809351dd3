/* Stand-in for the native ODE solver library: the five dodesol routines that the
 * IntelODESolverLibrary plugin calls, with the library's interface. Each integrates y in place
 * from t to t_end with GSL's gsl_odeiv2: an explicit embedded Runge-Kutta method for rkm9st,
 * an implicit BDF method for the other four. ipar, dpar and kd are taken and not used. */
#include <math.h>
#include <stdlib.h>
#include <string.h>
#include <gsl/gsl_errno.h>
#include <gsl/gsl_odeiv2.h>

typedef void (*rhs_t)(int *n, double *t, double *y, double *f);
typedef void (*jacmat_t)(int *n, double *t, double *y, double *a);

struct system { int n; rhs_t rhs; jacmat_t jacmat; };

static int func(double t, const double y[], double f[], void *params)
{
	struct system *s = params;
	s->rhs(&s->n, &t, (double *)y, f);
	return GSL_SUCCESS;
}

/* The Jacobi matrix a (by columns) from jacmat, or by finite differences of rhs without one;
 * GSL takes it by rows, with df/dt. */
static int jac(double t, const double y[], double *dfdy, double dfdt[], void *params)
{
	struct system *s = params;
	int n = s->n, i, j;
	double *a = malloc(sizeof(double) * (n * n + 3 * n)), *f0 = a + n * n, *f1 = f0 + n, *y1 = f1 + n;
	double dt = 1e-7 * fmax(fabs(t), 1.0);
	func(t, y, f0, s);
	if (s->jacmat)
		s->jacmat(&s->n, &t, (double *)y, a);
	else
		for (j = 0; j < n; j++) {
			double d = 1e-7 * fmax(fabs(y[j]), 1.0);
			memcpy(y1, y, sizeof(double) * n);
			y1[j] += d;
			func(t, y1, f1, s);
			for (i = 0; i < n; i++)
				a[i + j * n] = (f1[i] - f0[i]) / d;
		}
	for (i = 0; i < n; i++)
		for (j = 0; j < n; j++)
			dfdy[i * n + j] = a[i + j * n];
	func(t + dt, y, f1, s);
	for (i = 0; i < n; i++)
		dfdt[i] = (f1[i] - f0[i]) / dt;
	free(a);
	return GSL_SUCCESS;
}

/* h: first step, hm: least step, ep: relative tolerance, tr: threshold below which the error
 * is taken as absolute (ep * tr). */
static void solve(const gsl_odeiv2_step_type *type, int *n, double *t, double *t_end, double *y,
	rhs_t rhs, jacmat_t jacmat, double *h, double *hm, double *ep, double *tr, int *ierr)
{
	struct system s = { *n, rhs, jacmat };
	gsl_odeiv2_system sys = { func, jac, (size_t)*n, &s };
	gsl_odeiv2_driver *d = gsl_odeiv2_driver_alloc_y_new(&sys, type, *h, *ep * *tr, *ep);
	gsl_set_error_handler_off();
	gsl_odeiv2_driver_set_hmin(d, *hm);
	*ierr = gsl_odeiv2_driver_apply(d, t, *t_end, y);
	gsl_odeiv2_driver_free(d);
}

#define ROUTINE(name, type) \
	void dodesol_##name(int *ipar, int *n, double *t, double *t_end, double *y, rhs_t rhs, \
		double *h, double *hm, double *ep, double *tr, double *dpar, int *kd, int *ierr) \
	{ solve(type, n, t, t_end, y, rhs, NULL, h, hm, ep, tr, ierr); }
#define ROUTINE_JACMAT(name, type) \
	void dodesol_##name(int *ipar, int *n, double *t, double *t_end, double *y, rhs_t rhs, \
		jacmat_t jacmat, double *h, double *hm, double *ep, double *tr, double *dpar, int *kd, int *ierr) \
	{ solve(type, n, t, t_end, y, rhs, jacmat, h, hm, ep, tr, ierr); }

ROUTINE(rkm9st, gsl_odeiv2_step_rkf45)
ROUTINE(rkm9mkn, gsl_odeiv2_step_msbdf)
ROUTINE_JACMAT(rkm9mka, gsl_odeiv2_step_msbdf)
ROUTINE(mk52lfn, gsl_odeiv2_step_msbdf)
ROUTINE_JACMAT(mk52lfa, gsl_odeiv2_step_msbdf)
