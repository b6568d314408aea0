-- The merge functions of the contract documents (frmSelectionModeleContrat.DoFusion): the contract data of the
-- Word templates' OCTR marks, for a contract or for the rental contracts of an equipment card, with the same
-- columns as DoFusionDemande reads (dates dd/mm/yyyy, NBMOIS, Periodicite in words). Run once on the company
-- database, one batch per GO.
CREATE FUNCTION dbo.MG2S_fnLocaOne_FusionOCTRbyContractID (@ContractID int)
RETURNS TABLE AS RETURN (
  select octr.*, [@IXVINOR_ContratService].*, convert(varchar,U_N_VISITE_1,103) as SmallU_N_VISITE_1, convert(varchar,U_N_VISITE_2,103) as SmallU_N_VISITE_2, convert(varchar,U_N_VISITE_3,103) as SmallU_N_VISITE_3, convert(varchar,U_N_VISITE_4,103) as SmallU_N_VISITE_4,
    convert(varchar,U_N1_VISITE_1,103) as SmallU_N1_VISITE_1, convert(varchar,U_N1_VISITE_2,103) as SmallU_N1_VISITE_2, convert(varchar,U_N1_VISITE_3,103) as SmallU_N1_VISITE_3, convert(varchar,U_N1_VISITE_4,103) as SmallU_N1_VISITE_4,
    convert(varchar,U_N2_VISITE_1,103) as SmallU_N2_VISITE_1, convert(varchar,U_N2_VISITE_2,103) as SmallU_N2_VISITE_2, convert(varchar,U_N2_VISITE_3,103) as SmallU_N2_VISITE_3, convert(varchar,U_N2_VISITE_4,103) as SmallU_N2_VISITE_4,
    convert(varchar,startdate,103) as SmallStartDate, convert(varchar,enddate,103) as SmallEndDate, convert(varchar,U_IXVINOR_FININIT,103) as SmallU_IXVINOR_FININIT, convert(varchar,U_IXVINOR_FINCTR,103) as SmallU_IXVINOR_FINCTR,
    DATEDIFF(m,startdate,DATEADD(d,1,enddate)) AS NBMOIS,
    CASE when U_FrequUnite='M' and U_FrequQTE=1 then 'Mensuelle' when U_FrequUnite='M' and U_FrequQTE=2 then 'Bimestrielle' when U_FrequUnite='M' and U_FrequQTE=3 then 'Trimestrielle' when U_FrequUnite='M' and U_FrequQTE>3 then cast(U_FrequQTE as varchar(3))+' mois' when U_FrequUnite='A' then 'Annuelle' when U_FrequUnite='S' then 'Hebdomadaire' when U_FrequUnite='J' then 'Journalière' END as Periodicite
  from octr LEFT JOIN [@IXVINOR_ContratService] ON [@IXVINOR_ContratService].Code=octr.ContractID
  where octr.ContractID=@ContractID
)
GO
CREATE FUNCTION dbo.MG2S_fnLocaOne_FusionOCTRbyFE (@InsID int)
RETURNS TABLE AS RETURN (
  select octr.*, [@IXVINOR_ContratService].*, convert(varchar,U_N_VISITE_1,103) as SmallU_N_VISITE_1, convert(varchar,U_N_VISITE_2,103) as SmallU_N_VISITE_2, convert(varchar,U_N_VISITE_3,103) as SmallU_N_VISITE_3, convert(varchar,U_N_VISITE_4,103) as SmallU_N_VISITE_4,
    convert(varchar,U_N1_VISITE_1,103) as SmallU_N1_VISITE_1, convert(varchar,U_N1_VISITE_2,103) as SmallU_N1_VISITE_2, convert(varchar,U_N1_VISITE_3,103) as SmallU_N1_VISITE_3, convert(varchar,U_N1_VISITE_4,103) as SmallU_N1_VISITE_4,
    convert(varchar,U_N2_VISITE_1,103) as SmallU_N2_VISITE_1, convert(varchar,U_N2_VISITE_2,103) as SmallU_N2_VISITE_2, convert(varchar,U_N2_VISITE_3,103) as SmallU_N2_VISITE_3, convert(varchar,U_N2_VISITE_4,103) as SmallU_N2_VISITE_4,
    convert(varchar,startdate,103) as SmallStartDate, convert(varchar,enddate,103) as SmallEndDate, convert(varchar,U_IXVINOR_FININIT,103) as SmallU_IXVINOR_FININIT, convert(varchar,U_IXVINOR_FINCTR,103) as SmallU_IXVINOR_FINCTR,
    DATEDIFF(m,startdate,DATEADD(d,1,enddate)) AS NBMOIS,
    CASE when U_FrequUnite='M' and U_FrequQTE=1 then 'Mensuelle' when U_FrequUnite='M' and U_FrequQTE=2 then 'Bimestrielle' when U_FrequUnite='M' and U_FrequQTE=3 then 'Trimestrielle' when U_FrequUnite='M' and U_FrequQTE>3 then cast(U_FrequQTE as varchar(3))+' mois' when U_FrequUnite='A' then 'Annuelle' when U_FrequUnite='S' then 'Hebdomadaire' when U_FrequUnite='J' then 'Journalière' END as Periodicite
  from octr LEFT JOIN [@IXVINOR_ContratService] ON [@IXVINOR_ContratService].Code=octr.ContractID
  where octr.ContractID in (select ctr1.ContractID from ctr1 inner join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=@InsID AND SrvcType='R')
)
GO
