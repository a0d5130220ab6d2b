namespace psm_u_data
{
}
