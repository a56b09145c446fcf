/*
 * Three members named a, b and c, valued 0, 1 and 2.
 */
namespace DALLEDEX.T4Chart.Orders {
    enum OrderDisplayMethod { a, b, c }
}
