-- Flags that mark a patient's record as open by a user at a hospital.
CREATE TABLE IF NOT EXISTS patient_info_access (
    user_code varchar(50) NOT NULL,
    ho_code varchar(50) NOT NULL,
    patient_code varchar(50) NOT NULL
);
